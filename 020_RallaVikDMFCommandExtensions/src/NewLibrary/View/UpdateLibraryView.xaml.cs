/*
 * Dialog code-behind that sets its caption, overwrite prompt and button labels from application
 * string resources, with the update-at format string filled by the library resource.
 */
using System.Windows.Controls;
using RallaVik.DMF.Interop;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.View
{
    public partial class UpdateLibraryView
    {
        public UpdateLibraryView()
            : base()
        {
            InitializeComponent();

            UpdateLibraryTextBlock.Text = string.Format(
                System.Windows.Application.Current.Resources["_DMF_UpdateAt"].ToString(),
                System.Windows.Application.Current.Resources["_DMF_P26_Library"]);
            OverwriteTextBlock.Text = System.Windows.Application.Current.Resources["_DMF_OverwriteView"].ToString();
            OKButton.Content = System.Windows.Application.Current.Resources["_DMF_P80_OKAccept"].ToString();
            CloseButton.Content = System.Windows.Application.Current.Resources["_DMF_P163_Close"].ToString();
        }
    }
}
