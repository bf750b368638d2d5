/*
 * A user control showing a localized please-wait caption, whose Dispose drops the control's
 * reference to its Spinner element.
 */
namespace RallaVik.DMF.WPFExtensions.Controls
{
    using System;
    using System.Windows.Controls;

    /// <summary>
    /// Interaction logic for CircularProgress.xaml
    /// </summary>
    public partial class CircularProgress : UserControl, IDisposable
    {
        public CircularProgress()
        {
            this.InitializeComponent();
            this.PleaseWaitText.Text = DMFUtilities.DMFLanguageCentre.P43_PleaseWait();
        }

        public void Dispose()
        {
            if (this.Spinner == null)
            {
                return;
            }

            // Further calls to Dispose return at the null check above.
            this.Spinner = null;
        }
    }
}
