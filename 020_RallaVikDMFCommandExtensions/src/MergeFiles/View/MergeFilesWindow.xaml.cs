/*
 * Code-behind for the merge files window. The constructor fills the note label and each button
 * caption from application resources. Two async handlers forward load and closing to
 * MergeFilesWindowViewModel's InitializeAsync and OnClosingAsync.
 */
using System.ComponentModel;
using System.Windows;

using RallaVik.DMF.CommandExtensions.MergeFiles.ViewModel;

namespace RallaVik.DMF.CommandExtensions.MergeFiles.View
{
    /// <summary>
    /// Interaction logic for MergeFilesWindow.xaml
    /// </summary>
    public partial class MergeFilesWindow
    {
        public MergeFilesWindow()
        {
            // Captions are set after InitializeComponent, because the named controls exist only
            // once it has run.
            InitializeComponent();
        
            NoteLabel.Content = Application.Current.Resources[
                "_DMF_MergeFilesExcludedFilesNote"].ToString();
            RemoveButton.Content = Application.Current.Resources[
                "_DMF__Remove"].ToString();
            ClearButton.Content = Application.Current.Resources[
                "_DMF_P40_Clear"].ToString();
            AddFilesButton.Content = Application.Current.Resources[
                "_DMF_AddFiles"].ToString();
            MergeFilesButton.Content = Application.Current.Resources[
                "_DMF_MergeFiles"].ToString();
            ZipFilesButton.Content = Application.Current.Resources[
                "_DMF_ZipFiles"].ToString();
            CloseButton.Content = Application.Current.Resources[
                "_DMF_P163_Close"].ToString();
        }

        private async void MergeFilesWindow_OnLoaded(
            object sender, RoutedEventArgs e)
        {
            await MergeFilesWindowViewModel.InitializeAsync();
        }

        /// <summary>
        /// Being async void, the handler returns to WPF at its first await, so closing goes on
        /// without waiting for OnClosingAsync to finish.
        /// </summary>
        private async void MergeFilesWindow_OnClosing(
            object sender, CancelEventArgs e)
        {
            await MergeFilesWindowViewModel.OnClosingAsync();
        }
    }
}
