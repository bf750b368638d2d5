/*
 * Progress window whose title is the "_DMF_P43_PleaseWait" application resource followed by three
 * dots.
 */
using System.Windows;

namespace RallaVik.DMF.CommandExtensions.View
{
    public partial class ProgressWindow : ChildWindow
    {
        public ProgressWindow()
        {
            InitializeComponent();

            Title = $"{Application.Current.Resources["_DMF_P43_PleaseWait"]}...";
        }
    }
}
