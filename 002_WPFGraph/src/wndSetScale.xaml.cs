/*
 * Collects x and y axis limits from four text boxes: the close button parses them into the public
 * fields and sets DialogResult, so the caller reads the fields after the dialog returns true.
 */
using System.Windows;
using System.Windows.Controls;
using Microsoft.VisualBasic;

namespace WPF_Graph
{
    /// <summary>
    /// Interaction logic for wndSetScale.xaml
    /// </summary>
    public partial class wndSetScale : Window
    {
        public float xmin = 0f;
        public float xmax = 0f;
        public float ymin = 0f;
        public float ymax = 0f;
        public wndSetScale()
        {
            InitializeComponent();
        }

        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            // Commas become periods because Val reads only a period as the decimal point; text
            // that does not start with a number yields 0.
            xmin = (float)Conversion.Val(txtXmin.Text.Replace(",", "."));
            xmax = (float)Conversion.Val(txtXmax.Text.Replace(",", "."));
            ymin = (float)Conversion.Val(txtYmin.Text.Replace(",", "."));
            ymax = (float)Conversion.Val(txtYmax.Text.Replace(",", "."));
            this.DialogResult = true;
            this.Close();
        }
    }
}
