/*
 * Runs a single upload job at startup. It waits for the registry service to report ready,
 * initialises the application and collects file or folder paths from the command line. It then
 * asks for a save location in a dialog and passes the paths, as a file-drop data object, to a list
 * uploader. The app shuts down when no paths remain, the dialog is cancelled, the list is not
 * found, the upload call returns false or an exception occurs. Otherwise it keeps running until
 * the uploader raises its completion event.
 */
using DMFUtilities;
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Forms;

namespace SharePointUpload2
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : System.Windows.Application
    {
        /// <summary>
        /// The method is async void, so the outer catch is the only place its failures are handled.
        /// </summary>
        private async void Application_Startup(object sender, StartupEventArgs e)
        {
            try
            {
                Cursor.Current = Cursors.WaitCursor;

                // The service check runs before anything else, and a failure there goes to the
                // catch, which shows an error and shuts down.
                ServiceClient.RegistryServiceNoCallBack.RunOnChannel((IRegistryServicesNoCallBack proxy) =>
                {
                        proxy.CheckReady();
                    });

                DMFApplication.Initialise();

                LoadComponent(new Uri("/RallaVik.DMF.WPFExtensions;component/uploadcompletedialog.xaml", UriKind.Relative));

                // No Wait cursor from here.
                Cursor.Current = Cursors.Default;
            
                List<string> fileOrFolderPaths = Environment.GetCommandLineArgs().ToList();
                // Drops blank arguments and any argument ending in "SharePointUpload.exe". For
                // example, ["C:\\app\\SharePointUpload.exe", "a.docx"] becomes ["a.docx"].
                fileOrFolderPaths.RemoveAll(i => string.IsNullOrWhiteSpace(i) || (i.EndsWith(nameof(SharePointUpload) + ".exe", StringComparison.OrdinalIgnoreCase)));

                if (!fileOrFolderPaths.Any())
                {
                    Dispatcher.InvokeShutdown();
                    return;
                }

                Trace.WriteInformation(string.Join(System.Environment.NewLine + "-", fileOrFolderPaths));

                var fileName = string.Empty;

                var path = fileOrFolderPaths.First();

                // A file name is prefilled only when exactly one existing path is given and it is
                // not a directory. With folders or several paths, fileName stays empty.
                if (fileOrFolderPaths.Count == 1 && !string.IsNullOrWhiteSpace(path) && System.IO.File.Exists(path))
                {
                    // Only for single file.

                    var fileAttributes = System.IO.File.GetAttributes(path);

                    if ((fileAttributes & System.IO.FileAttributes.Directory) != System.IO.FileAttributes.Directory)
                    {
                        var newTemplateFileInfo = new System.IO.FileInfo(path);

                        fileName = newTemplateFileInfo.Name;
                    }
                }

                var (cancel, listFullUrl, listName, site) = GetSaveLocation(fileName);

                if (cancel)
                {
                    Dispatcher.InvokeShutdown();
                    return;
                }

                var lfu = new ListFileUploader(listFullUrl, listName, site);
                lfu.DeleteLocalFilesOnComplete();

                await lfu.InitializeAsync();

                // A null List means the chosen list could not be used. The uploader is disposed
                // here because no completion event will follow.
                if (lfu.List == null)
                {
                    lfu.Dispose();

                    Dispatcher.InvokeShutdown();
                    return;
                }

                // The handler is attached before the upload starts, so a completion during the
                // await is not missed.
                lfu.uploadCompleted += ListFileUploader_UploadCompleted;
                var dataObject = new System.Windows.DataObject(System.Windows.DataFormats.FileDrop, fileOrFolderPaths.ToArray(), true);

                // A true result leaves the app running until ListFileUploader_UploadCompleted
                // shuts it down.
                if (!await DragDropUtilities.UploadFilesOrFoldersFromSystemAsync(dataObject, lfu, null))
                {
                    Dispatcher.InvokeShutdown();
                }
            }
            catch (Exception ex)
            {
                Cursor.Current = Cursors.Default;

                Trace.WriteError(ex);

                DMFMessageBox.ShowError();

                Dispatcher.InvokeShutdown();
            }
            finally
            {
                // Also resets the cursor on the early-return paths.
                Cursor.Current = Cursors.Default;
            }
        }

        private static (bool Cancel, string ListFullURL, string ListName, string Site) GetSaveLocation(string fileName)
        {
            // An empty name opens the dialog with its flag set to true and no name. Otherwise the
            // name is passed in with the flag false.
            var window = string.IsNullOrWhiteSpace(fileName)
                            ? new SaveDialog(string.Empty, true, null, string.Empty, null)
                            : new SaveDialog(fileName, false, null, string.Empty, null);
            window.ShowDialog();

            // Any option other than None counts as a cancel, and the location strings come back
            // empty.
            if (window.SaveOnSendOption != RallaVik.DMF.WPFExtensions.Windows.SaveOnSendOptions.None)
            {
                return (true, string.Empty, string.Empty, string.Empty);
            }

            return (false, window.ListFullURL, window.ListName, window.Site);
        }

        /// <summary>
        /// Falls back to the uploader carried in the event args when the sender is not a
        /// ListFileUploader.
        /// </summary>
        private void ListFileUploader_UploadCompleted(object sender, ListFileUploader.UploadCompleteEventArgs e)
        {
            (sender as ListFileUploader ?? e.Lfu)?.Dispose();

            Dispatcher.InvokeShutdown();
        }
    }
}
