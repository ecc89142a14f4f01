using System;
using System.Collections.Generic;
using Microsoft.VisualBasic;

/// <summary>
/// Axis class for WPF_graph
/// </summary>
namespace WPF_Graph
{
    public class clsAxis
    {
        private bool mAutoTickDist = true;
        public bool AutoTickDist
        {
            get { return mAutoTickDist; }
            set { mAutoTickDist = value; }
        }

        private string mTitle = "";
        public string Title
        {
            get { return mTitle; }
            set { mTitle = value; }
        }

        private int mPrefNumTicks = 5;
        public int PreferredNumTicks
        {
            get { return mPrefNumTicks; }
            set
            {
                // Two ticks are the least allowed, since one tick would make the divisor in
                // CalcTickVals zero.
                if (value > 1)
                {
                    mPrefNumTicks = value;
                    CalcTickVals();
                }
                else
                    throw new ArgumentOutOfRangeException("value must be larger than 1");
            }
        }
        
        private double mMinVal = -1;
        public double MinVal
        {
            get { return mMinVal; }
        }

        private double mMaxVal = 1;
        public double MaxVal
        {
            get { return mMaxVal; }
        }

        private List<double> mTickVal = new List<double>();
        public List<double> TickVal
        {
            get { return mTickVal; }
        }

        private double mTickDist;
        public double TickDist
        {
            get { return mTickDist; }
            set { mTickDist = value; }
        }

        //values for Undo function for SetScale method
        private double lastMinVal = -1;
        private double lastMaxVal = 1;

        /// <summary>
        /// initializes a new axis
        /// </summary>
        public clsAxis()
        {
            CalcTickVals();
        }

        /// <summary>
        /// Sets the Minimum and Maximum value of an axis
        /// </summary>
        /// <param name="min">Minimun value of the axis</param>
        /// <param name="max">Maximum value of the axis</param>
        public void SetScale(double min, double max)
        {
            // A range with min not below max is ignored and leaves the undo values unchanged.
            if (min < max)
            {
                lastMinVal = mMinVal;
                lastMaxVal = mMaxVal;

                mMinVal = min;
                mMaxVal = max;

                CalcTickVals();
            }
        }

        /// <summary>
        /// Undo the last SetScale commad
        /// </summary>
        public void undoSetScale()
        {
            // SetScale stores the current range as the last one, so a second undo swaps back again
            // rather than going further back.
            SetScale(lastMinVal, lastMaxVal);
            CalcTickVals();
        }

        /// <summary>
        /// Caluculates the Values for the single ticks
        /// </summary>
        private void CalcTickVals()
        {
            mTickVal.Clear();
            // Spans 1.25 times the range so the rounded tick distance tends to give about
            // PreferredNumTicks ticks with some slack; e.g. range -1..1 with 5 ticks gives 2.5/4 =
            // 0.625, matched to 0.5.
            float diff = (float)((mMaxVal - mMinVal) * 1.25);
            // Non-short-circuit OR; a zero distance is always recalculated, even with auto off, so
            // the divisions below never divide by zero.
            if (mAutoTickDist | mTickDist == 0) //calculate tick distance if TickAutoDist is activated or tickDist = 0
            {
                float unroundedTickDist = diff / (mPrefNumTicks - 1);
                mTickDist = Math.Abs(FindBestMatchWithPreferredValues(unroundedTickDist));
            }

            //make sure ticks are on the axes
            double firstTickPosition = mTickDist * Conversion.Int(mMinVal / mTickDist);
            // Conversion.Int floors, so these start at or below the minimum and at or above the
            // maximum; the two checks below pull them inside the range.
            double lastTickPosition = mTickDist * Conversion.Int(mMaxVal / mTickDist + 1);
            if (firstTickPosition < mMinVal)
                firstTickPosition += mTickDist;
            if (lastTickPosition > mMaxVal)
                lastTickPosition -= mTickDist;
            
            //calc single ticks
            // Accumulates the step, so rounding can leave the last tick just past
            // lastTickPosition and drop it.
            for (double i = firstTickPosition; (mTickDist >= 0) ? i <= lastTickPosition : i >= lastTickPosition; i += mTickDist)
                mTickVal.Add(i);
        }

        /// <summary>
        /// Finds the best preferred value that is closest to x
        /// </summary>
        /// <param name="x">any given number</param>
        /// <returns>Returns the best matching preferred value that is closest to x</returns>
        /// <remarks >Preferred values are 1, 2, 2.5, 5, 7.5 multiplied by 10^n</remarks>
        private double FindBestMatchWithPreferredValues(double x)
        {
            if (x != 0)
            {
                x = Math.Abs(x);
                // 10 is the next decade's 1, so 9.375 is matched to 10 rather than 7.5.
                double[] prefVal = new double[] { 1, 2, 2.5, 5, 7.5, 10 };
                // Floor of log10 gives the decade; e.g. 0.625 gives e = -1 and x becomes 6.25,
                // whose nearest preferred value 5 yields 0.5.
                int e = checked((int)Conversion.Int(Math.Log10(x)));
                x *= Math.Pow(10, -e);
                float minAbs = 10000;
                double bestMatch = 1;
                foreach (double item in prefVal)
                {
                    float diffAbs = (float)Math.Abs(item - x);
                    // Strict less-than keeps the earlier value on ties, e.g. 1.5 picks 1 over 2.
                    if (diffAbs < minAbs)
                    {
                        minAbs = diffAbs;
                        bestMatch = item;
                    }
                }

                return bestMatch * Math.Pow(10, e);
            }
            return 0;
        }
    }

}
