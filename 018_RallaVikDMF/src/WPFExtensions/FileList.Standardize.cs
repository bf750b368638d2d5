/*
 * Runs the Standardize command for the selected items of a file list. It first waits for open
 * context menus to close and moves to the main thread. It then applies guards in order: selection
 * and list must exist, the count must be within the configured limit, the configured email
 * file-name format must be supported, and the list must not require check-out. Each failing guard
 * shows an error or trace and returns before the selection is passed to StandardizeEmailsAsync.
 * Any exception is traced rather than rethrown.
 */
using rallavik.office.utilities;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Types;
using RallaVik.DMF.Utilities;
using RallaVik.DMF.WPFExtensions.Controls;
using RallaVik.DMF.WPFExtensions.Events;
using RallaVik.DMF.WPFExtensions.FileOperations;
using RallaVik.DMF.WPFExtensions.Interfaces;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;
using RallaVik.SharePoint.Types;
using RallaVik.DMF.Extensibility;
using DMFUtilities;
using Microsoft.VisualStudio.Threading;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Net.Http;
using System.Reactive.Disposables;
using System.Reactive.Linq;
using System.Windows;
using System.Windows.Controls;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// FileList.xaml的互動邏輯
    /// </summary>
    public sealed partial class FileList : UserControl, IRetriable, IDisposable, IDMFFileList, INotifyPropertyChanged
    {

        /// <param name="sender">The object that raises the event.</param>
        /// <param name="e">The event data.</param>
        public delegate void SearchResultsRoutedEventHandler(object sender, RallaVik.DMF.WPFExtensions.Events.SearchResultEventArgs e);

        /// <param name="sender">The object that raises the event.</param>
        /// <param name="e">The event data.</param>
        public delegate void ClientOnlySearchResultsRoutedEventHandler(object sender, RallaVik.DMF.WPFExtensions.Events.ClientOnlySearchResultEventArgs e);

        /// <summary>
        /// Handles the Standardize button click event
        /// </summary>
        /// <param name="sender">The event sender.</param>
        private async void ButtonStandardize_Click(object sender)
        {
            // The handler is async void, so no caller can observe its exceptions, and every
            // failure is caught and traced here.
            try
            {
                // Menus are allowed to close before any dialog is shown or work begins.
                await OperationContextMenu.WaitForMenusToCloseAsync();
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();

                // Nothing happens unless the sender is a FileList; the selection and list come
                // from that control while the work runs on this instance.
                if (sender is FileList fileListControl)
                {
                    // ToList takes a snapshot, so the limit check and the standardize call see the
                    // same selection.
                    var selectedItems = fileListControl.SelectedItems?.ToList();
                    var currentList = fileListControl.ItemData?.Items?.List;

                    if (selectedItems == null || currentList == null)
                    {
                        Trace.WriteError("Unable to standardize as either selected items or list is null.");

                        return;
                    }

                    // For example, with a limit of 50, selecting 51 items shows the error with 50
                    // appended, while exactly 50 items passes.
                    int maxFileLimit = DMFUtilities.DMFSettings.Current.StandardizeMaxFilesLimit.Value;

                    if (selectedItems.Count() > maxFileLimit)
                    {
                        DMFMessageBox.ShowError($"{Application.Current.Resources["_DMF_MaxNumberOfSelectedFilesExceeded"]}: {maxFileLimit}");

                        return;
                    }

                    //Outlook emails
                    if (Standardizer.IsConfiguredEmailFileFormatSupported(out var unsupportedFormats) == false)
                    {
                        DMFMessageBox.ShowError(string.Format(Application.Current.Resources["_DMF_EmailFileNameFormatNotSupported"].ToString(), $"'{unsupportedFormats}'"));

                        return;
                    }

                    // Standardizing is refused while the list requires check-out, and the message
                    // names the list by its title.
                    if (currentList.RequireCheckout)
                    {
                        DMFMessageBox.ShowError(string.Format(Application.Current.Resources["_DMF_TurnOffRequireCheckout"].ToString(), $"'{currentList?.Title}'"));

                        return;
                    }

                    await this.StandardizeEmailsAsync(currentList, selectedItems, fileListControl);
                }
            }
            catch (Exception exception)
            {
                Trace.WriteError(exception);
            }
        }
    }
}
