/*
 * xUnit tests for how clsAxis sets its range and ticks: the default -1 to 1, spacing chosen by
 * SetScale, rejected ranges, undo, the tick-count limit and a fixed spacing.
 */
using System;
using WPF_Graph;
using Xunit;

public class clsAxisTests
{
    [Fact]
    public void DefaultAxisAndSetScalePutTicksOnPreferredValues()
    {
        var axis = new clsAxis();
        Assert.Equal(new[] { -1.0, -0.5, 0.0, 0.5, 1.0 }, axis.TickVal);

        axis.SetScale(0, 13440);
        Assert.Equal(0, axis.MinVal);
        Assert.Equal(13440, axis.MaxVal);
        Assert.Equal(5000, axis.TickDist);
        // For a span of 13440 the expected step is 5000, and the ticks stop at 10000 because 15000
        // lies past MaxVal.
        Assert.Equal(new[] { 0.0, 5000.0, 10000.0 }, axis.TickVal);
    }

    [Fact]
    public void SetScaleIgnoresARangeWhoseMinIsNotBelowMax()
    {
        var axis = new clsAxis();
        // An empty range and a reversed one should both leave the default -1 to 1 in place.
        axis.SetScale(2, 2);
        axis.SetScale(5, 1);
        Assert.Equal(-1, axis.MinVal);
        Assert.Equal(1, axis.MaxVal);
    }

    [Fact]
    public void UndoSetScaleSwapsBackAndASecondUndoSwapsForward()
    {
        var axis = new clsAxis();
        axis.SetScale(0, 10);
        axis.undoSetScale();
        Assert.Equal(-1, axis.MinVal);
        Assert.Equal(1, axis.MaxVal);
        // A second undo brings back 0 to 10, so undo swaps the two ranges rather than stepping
        // back further.
        axis.undoSetScale();
        Assert.Equal(0, axis.MinVal);
        Assert.Equal(10, axis.MaxVal);
    }

    [Fact]
    public void PreferredNumTicksBelowTwoThrows()
    {
        var axis = new clsAxis();
        Assert.Throws<ArgumentOutOfRangeException>(() => axis.PreferredNumTicks = 1);
        axis.PreferredNumTicks = 3;
        Assert.Equal(new[] { -1.0, 0.0, 1.0 }, axis.TickVal);
    }

    [Fact]
    public void ACallersTickDistIsKeptWithAutoTickDistOff()
    {
        var axis = new clsAxis();
        axis.AutoTickDist = false;
        axis.TickDist = 0.25;
        axis.SetScale(0, 1);
        Assert.Equal(0.25, axis.TickDist);
        Assert.Equal(new[] { 0.0, 0.25, 0.5, 0.75, 1.0 }, axis.TickVal);
    }
}
