/*
 * Code-behind for a window that fills its buttons, title and labels from application resources,
 * keeps the web URL and file path, and passes both to ApproveRejectViewModel.InitializeAsync once
 * the window has loaded.
 */
using System.Windows;

namespace RallaVik.DMF.CommandExtensions.ContentApproval.View
{
    /// <summary>
    /// Interaction logic for ApproveRejectWindow.xaml
    /// </summary>
    public partial class ApproveRejectWindow
    {
        /// <summary>
        /// Held from construction until the Loaded handler needs them.
        /// </summary>
        private readonly string _webUrl;
        private readonly string _fullFilePath;

        public ApproveRejectWindow(string webUrl, string fullFilePath)
        {
            InitializeComponent();

            _webUrl = webUrl;
            _fullFilePath = fullFilePath;

            OkButton.Content = Application.Current.Resources["_DMF_P80_OKAccept"].ToString();
            CloseButton.Content = Application.Current.Resources["_DMF_P163_Close"].ToString();
            // Joins two resource values with a slash, so values "Approve" and "Reject" give the
            // title "Approve/Reject".
            Title = string.Format("{0}/{1}", Application.Current.Resources["_DMF_Approve"], Application.Current.Resources["_DMF_Reject"]);
            StatusTextBlock.Text = Application.Current.Resources["_DMF_Status"].ToString();
            CommentTextBlock.Text = Application.Current.Resources["_DMF_Comment"].ToString();
        }

        /// <summary>
        /// Being async void, this handler returns at the first await, so errors from
        /// InitializeAsync cannot reach whatever raised Loaded.
        /// </summary>
        private async void ApproveRejectWindow_OnLoaded(object sender, RoutedEventArgs e)
        {
            await ApproveRejectViewModel.InitializeAsync(_webUrl, _fullFilePath);
        }
    }
}
