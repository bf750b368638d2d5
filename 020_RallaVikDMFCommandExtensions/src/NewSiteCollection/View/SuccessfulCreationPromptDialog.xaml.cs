/*
 * Code-behind for a post-creation dialog offering Close, Navigate to Site or Create another. It
 * exposes localised labels and a system question icon as properties for the markup. Each button
 * records a Response and closes the window. The closing handler turns that Response into the
 * DialogResult.
 */
using System.Drawing;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Interop;

namespace RallaVik.DMF.CommandExtensions.NewSiteCollection.View
{
    /// <summary>
    /// Interaction logic for SuccessfulCreationPromptDialog.xaml
    /// </summary>
    public partial class SuccessfulCreationPromptDialog
    {
        /// <summary>
        /// Starts as Close (0) and is only changed by the Navigate and Create-another handlers.
        /// Closing through the window frame or the Close button therefore reports Close.
        /// </summary>
        internal Response Result { get; private set; }

        public string CloseLabel { get; }
        public string CreateAnotherLabel { get; }
        public string CreatedSuccessfullyLabel { get; }
        public string NavigateToSiteLabel { get; }
        public ImageSource QuestionIcon { get; }

        public SuccessfulCreationPromptDialog(string siteTitle)
        {
            // If the resource is missing, the format string is empty and the label ends up empty.
            // The other labels fall back to fixed English text instead.
            CreatedSuccessfullyLabel = string.Format((Application.Current.Resources["_DMF_SiteCollectionCreatedSuccessfully"])?.ToString() ?? string.Empty, siteTitle);
            CloseLabel = Application.Current.Resources["_DMF_P163_Close"]?.ToString() ?? "Close";
            CreateAnotherLabel = Application.Current.Resources["_DMF_CreateAnother"]?.ToString() ?? "Create another";
            NavigateToSiteLabel = Application.Current.Resources["_DMF_NavigateToSite"]?.ToString() ?? "Navigate to Site";

            var icon = SystemIcons.Question;
            // Converts the Win32 icon handle into a WPF BitmapSource at its native size, so XAML
            // can bind to it.
            QuestionIcon = Imaging.CreateBitmapSourceFromHIcon(icon.Handle, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions());

            InitializeComponent();
        }

        internal enum Response
        {
            Close = 0,
            NavigateToLocation = 1,
            CreateAnother = 2
        }

        private void Close_OnClick(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void Navigate_OnClick(object sender, RoutedEventArgs e)
        {
            Result = Response.NavigateToLocation;
            Close();
        }

        private void CreateAnother_OnClick(object sender, RoutedEventArgs e)
        {
            Result = Response.CreateAnother;
            Close();
        }

        private void Dialog_OnClosing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // ShowDialog returns true for Navigate or Create another and false for Close. Callers
            // read Result to tell the two true cases apart.
            DialogResult = Result != Response.Close;
        }
    }
}
