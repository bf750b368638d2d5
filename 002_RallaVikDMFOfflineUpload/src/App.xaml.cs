/*
 * Finds hidden TreeItemVM.xml marker files under the offline folder and turns each into a list or
 * folder upload target. For each target directory that holds other files, it asks the user whether
 * to upload them, and accepted directories go through ListFileUploader, which deletes the local
 * files when done. A counter guarded by _countLock starts at the number of targets and drops by
 * one for each declined prompt and each uploadCompleted event. Whichever path brings it to zero
 * shuts down the dispatcher, and any startup failure is traced, shown and also ends in shutdown.
 */
using DMFUtilities;
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.TreeView;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows;

namespace RallaVik.DMF.OfflineUpload
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
        /// <summary>
        /// Guards _uploadCounter, which the startup loop and the uploadCompleted handler both
        /// change.
        /// </summary>
        private readonly object _countLock = new object();

        /// <summary>
        /// App Constructor
        /// </summary>
        public App()
        {
        }

        /// <summary>
        /// Override OnStartup
        /// </summary>
        /// <param name="e"></param>
        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
        }

        /// <summary>
        /// Number of target directories still waiting for a decline or a completion event; zero
        /// means the application can shut down.
        /// </summary>
        private int _uploadCounter = 0;

        /// <summary>
        /// Pairs a deserialized upload target with the directory that holds its offline files and
        /// marker.
        /// </summary>
        class OfflineUploadLocation
        {
            public TreeItemVM LocationVM { get; set; }

            public string Path { get; set; }

            public OfflineUploadLocation(TreeItemVM location, string dirpath)
            {
                this.LocationVM = location;
                this.Path = dirpath;
            }
        }

        /// <summary>
        /// The outer try catches any failure in the steps below, reports it and shuts down, so the
        /// async void handler does not leave the application running after an error.
        /// </summary>
        private async void Application_Startup(object sender, StartupEventArgs e)
        {
            try
            {
                // Check that the service is available only
                ServiceClient.RegistryServiceNoCallBack.RunOnChannel(proxy => proxy.CheckReady());

                var loggingLevel = DMFSettings.Current.LoggingLevel.Value;
                DMFApplication.Initialise();

                LoadComponent(new Uri("/RallaVik.DMF.WPFExtensions;component/uploadcompletedialog.xaml", UriKind.Relative));

                List<FileOperations.ListFileUploader.FileWithProperties> draggedFileInfos = new List<FileOperations.ListFileUploader.FileWithProperties>();

                List<OfflineUploadLocation> offlineToUpload = new List<OfflineUploadLocation>();

                var offlinepath = RallaVik.DMF.WPFExtensions.TreeView.TreeView.GetOfflineFilePath();
                // AllDirectories makes the search cover every subdirectory, so each nested offline
                // location's marker is found.
                var files = Directory.GetFiles(offlinepath, "TreeItemVM.xml", SearchOption.AllDirectories);
                foreach (var file in files)
                {
                    FileInfo fi = new FileInfo(file);
                    // Only hidden marker files are treated as upload targets; visible files with
                    // the same name are ignored.
                    if ((System.IO.File.GetAttributes(file) & FileAttributes.Hidden) == FileAttributes.Hidden)
                    {
                        // A marker that cannot be read or deserialized is skipped silently, and
                        // the scan goes on with the next one.
                        try
                        {
                            TreeItemVM rootVM = null;
                            var fileText = File.ReadAllText(file);

                            // The root element name picks the type to deserialize into; a
                            // DocumentSetVM is read but then dropped by the check below.
                            if (fileText.StartsWith("<ListVM"))
                            {
                                rootVM = (TreeItemVM)DMFUtilities.Serializer.DataContractDeSerialize(fileText, typeof(ListVM));
                            }
                            else if (fileText.StartsWith("<FolderVM"))
                            {
                                rootVM = (TreeItemVM)DMFUtilities.Serializer.DataContractDeSerialize(fileText, typeof(FolderVM));
                            }
                            else if (fileText.StartsWith("<DocumentSetVM"))
                            {
                                rootVM = (TreeItemVM)DMFUtilities.Serializer.DataContractDeSerialize(fileText, typeof(DocumentSetVM));
                            }

                            if (rootVM is ListVM || rootVM is FolderVM)     // Only lists/document libraries(ListVM) and folders(FolderVM) can be uploaded
                            {
                                // The count includes the marker itself, so more than one means at
                                // least one other file; a directory that holds only TreeItemVM.xml
                                // gets no prompt.
                                if (Directory.GetFiles(fi.Directory.FullName).Count() > 1)
                                    offlineToUpload.Add(new OfflineUploadLocation(rootVM, fi.Directory.FullName));
                            }
                        }
                        catch { }
                    }
                }

                lock (_countLock)
                {
                    // Set before any prompt, so early completions cannot drive the counter to zero
                    // while directories are still unprocessed.
                    _uploadCounter = offlineToUpload.Count;
                }

                foreach (var item in offlineToUpload)
                {
                    draggedFileInfos.Clear();

                    var filelist = Directory.GetFiles(item.Path);
                    // One is subtracted for the marker, so a directory with four files reports
                    // three to the user.
                    if (MessageBox.Show(DMFLanguageCentre.P215_DoYouWantToUploadOfflineFiles(filelist.Count() - 1, item.LocationVM.Name, item.Path), Application.Current.Resources[@"_DMF_BrandNameLong"].ToString(), MessageBoxButton.YesNo) == MessageBoxResult.Yes)
                    {
                        foreach (string fileName in filelist)
                        {
                            if (!string.IsNullOrEmpty(fileName))
                            {
                                var fi = new FileInfo(fileName);
                                // Hidden files, the marker among them, are left out of the upload.
                                if ((fi.Attributes & FileAttributes.Hidden) != FileAttributes.Hidden)
                                    draggedFileInfos.Add(new FileOperations.ListFileUploader.FileWithProperties(fi));
                            }
                        }
                        var listUploader = new FileOperations.ListFileUploader(item.LocationVM.Path, item.LocationVM.Name, DMFUtilities.ServerCollection.Current[item.LocationVM.WebAppUrl]);
                        await listUploader.InitializeAsync();
                        listUploader.DeleteLocalFilesOnComplete();
                        // Subscribed before UploadFilesAsync so that the completion is counted;
                        // the handler also disposes this uploader.
                        listUploader.uploadCompleted += listUploader_uploadCompleted;

                        // Awaited, so directories are prompted and uploaded one after another.
                        await listUploader.UploadFilesAsync(draggedFileInfos);
                    }
                    else
                    {
                        lock (_countLock)
                        {
                            _uploadCounter--;
                        }
                    }
                }

                try
                {
                    lock (_countLock)
                    {
                        // Covers the case where every prompt was declined or no target was found;
                        // if uploads are still pending, their completion handler performs the
                        // shutdown instead.
                        if (_uploadCounter == 0)
                        {
                            DMFUtilities.Trace.WriteInformation($"Dispatcher has been invoked in {"App -> If UploadCounter"}.");
                            this.Dispatcher.InvokeShutdown();
                        }
                    }
                }
                catch (Exception ex)
                {
                    DMFUtilities.Trace.WriteError(ex);
                    DMFMessageBox.ShowError();
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                DMFMessageBox.ShowError();
                this.Dispatcher.InvokeShutdown();
                return;
            }
        }

        /// <summary>
        /// Counts down once for each finished upload and shuts down at zero; the finally block
        /// disposes the sending uploader even if the shutdown call throws.
        /// </summary>
        private void listUploader_uploadCompleted(object sender, ListFileUploader.UploadCompleteEventArgs e)
        {
            ListFileUploader tempListUploader = null;
            try
            {
                tempListUploader = sender as ListFileUploader;

                lock (_countLock)
                {
                    _uploadCounter--;

                    if (_uploadCounter == 0)
                    {
                        DMFUtilities.Trace.WriteInformation($"Dispatcher has been invoked in {"App - listUploader_uploadCompleted"}.");
                        this.Dispatcher.InvokeShutdown();
                    }
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                DMFMessageBox.ShowError();
            }
            finally
            {
                if (tempListUploader != null) { tempListUploader.Dispose(); tempListUploader = null; }
            }
        }
    }
}
