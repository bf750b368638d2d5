using System;
using System.Windows;
using DMFUtilities;
using RallaVik.DMF.WPFExtensions.EDLS;
using RallaVik.DMF.WPFExtensions.Windows;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs.ViewModel;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Names a new folder or document set and creates it (its prompter, from FolderMetadataPrompter, does the work);
    /// an existing one is shown by name. With a PermissionsPicker the window only hands the folder to the picker.
    /// </summary>
    public partial class FolderWindow : ChildWindow
    {
        private readonly FolderViewModel _viewModel;

        public FolderWindow(FolderViewModel viewModel, PermissionsPicker permissionsPicker)
        {
            InitializeComponent();
            _viewModel = viewModel;
            DataContext = viewModel;
            btnOK.Content = DMFLanguageCentre.P80_OKAccept();
            btnCancel.Content = DMFLanguageCentre.P81_Cancel();
            var prompter = FolderMetadataPrompter.For(viewModel);
            txtName.IsReadOnly = prompter?.IsNew != true;
            if (permissionsPicker != null && prompter != null)
                permissionsPicker.Folder = prompter;
        }

        private void OK_Click(object sender, RoutedEventArgs e)
        {
            var prompter = FolderMetadataPrompter.For(_viewModel);
            if (prompter?.IsNew == true)
            {
                if (string.IsNullOrWhiteSpace(_viewModel.Folder.Name))
                    return;
                try
                {
                    if (!prompter.CreateFolder())
                    {
                        DMFMessageBox.ShowError();
                        return;
                    }
                }
                catch (Exception ex)
                {
                    Trace.WriteError(ex);
                    DMFMessageBox.ShowError();
                    return;
                }
            }
            DialogResult = true;
        }
    }
}
