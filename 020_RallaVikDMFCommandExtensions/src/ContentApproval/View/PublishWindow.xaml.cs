/*
 * Code-behind for a publish window that sets its button, title and comment-label text from
 * application resources and hands the web URL and file path to PublishWindowViewModel as
 * properties.
 */
using System.Windows;

namespace RallaVik.DMF.CommandExtensions.ContentApproval.View
{
    /// <summary>
    /// Interaction logic for PublishWindow.xaml
    /// </summary>
    public partial class PublishWindow
    {
        public PublishWindow(string webUrl, string fullFilePath)
        {
            InitializeComponent();

            OkButton.Content = Application.Current.Resources["_DMF_P80_OKAccept"].ToString();
            CloseButton.Content = Application.Current.Resources["_DMF_P163_Close"].ToString();
            Title = Application.Current.Resources["_DMF_Publish"].ToString();
            CommentTextBlock.Text = Application.Current.Resources["_DMF_Comment"].ToString();

            // Assigned in the constructor, not on load, and no separate initialization call
            // follows.
            PublishWindowViewModel.WebUrl = webUrl;
            PublishWindowViewModel.FullFilePath = fullFilePath;
        }
    }
}
