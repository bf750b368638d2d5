/*
 * Adds a file-list command that downloads each selected file, converts it to PDF and opens a new
 * Outlook mail with the PDFs attached. The can-execute handler enables it only when every selected
 * item reports as convertible. The executed handler shows a progress window while SendAsPdfAsync
 * runs one download-and-convert task per item concurrently, collects the non-empty PDF paths and
 * passes them to the mail step. That step attaches each file and then deletes its parent
 * directory. Per-item failures are logged and yield an empty path, so one bad file drops out
 * without cancelling the rest.
 */
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.CommandExtensions.View;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.Interop;
using Outlook = Microsoft.Office.Interop.Outlook;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace RallaVik.DMF.CommandExtensions.SendAsPdf.FileListCommands
{
    [DMFExtension(typeof(IExternalItemCommandDefinition), Name = "Send As PDF", RequiresLicence = false, Version = "1.0.0.0")]
    public class SendAsPdfCommand : RoutedUICommand, IExternalItemCommand
    {
        public Image Icon { get; }

        /// <summary>
        /// The base arguments give the display text, command name and owner type, and the icon call
        /// supplies one image per DPI scale.
        /// </summary>
        public SendAsPdfCommand() : base("PDF", nameof(SendAsPdfCommand), typeof(SendAsPdfCommand))
        {
            Icon = CommonCommandUtility.GetDpiAwareIcon(
                "SendAsPdf/Images",
                "SendAsAttachmentToMailRecipient.png",
                "SendAsAttachmentToMailRecipient@2x.png",
                "SendAsAttachmentToMailRecipient@3x.png",
                "SendAsAttachmentToMailRecipient@4x.png"
            );
        }

        public IEnumerable<IExternalItemCommandDefinition> Children => new List<IExternalItemCommandDefinition>();

        public IExternalItemCommand Command => this;

        public CanExecuteRoutedEventHandler CommandCanExecute => OnCommandCanExecute;

        public ExecutedRoutedEventHandler CommandExecuted => OnCommandExecuted;

        public bool ExplicitlyDisabled => false;

        public string? InsertAt => null;

        /// <summary>
        /// Together with InsertPosition.After and InsertParent, this positions the command relative
        /// to the SendAsLink entry inside the SendAs group.
        /// </summary>
        public string? InsertBefore => "SendAsLink";

        public InsertPosition InsertPosition => InsertPosition.After;

        public string? InsertParent => "SendAs";

        public BasePermissions RequiredPermissions => BasePermissions.Open;

        public bool RequiresItemSelection => true;

        public ItemTypes SupportedItemTypes => ItemTypes.Default | ItemTypes.Lite | ItemTypes.Recent | ItemTypes.Search;

        public bool SupportsMultipleSelection => true;

        private static void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            try
            {
                // Sources other than a file list leave CanExecute at its default of false.
                if (args.Source is not IDMFFileList fileList)
                    return;

                if (fileList.SelectedItems == null || !fileList.SelectedItems.Any())
                {
                    args.CanExecute = false;
                    return;
                }

                // All requires every item to pass, so a single unconvertible file in a
                // multi-selection disables the whole command.
                args.CanExecute = fileList.SelectedItems.All(selectedItem =>
                    FileHelper.CanBeConvertedToPDF(selectedItem?.FullFilePath)
                );
            }
            catch (Exception ex)
            {
                // Errors are only logged, and CanExecute keeps whatever value it already had.
                Logging.LogError(ex);
            }
        }

        /// <summary>
        /// As an async void event handler nothing awaits this method, so its own try/catch is the
        /// only place its exceptions are handled.
        /// </summary>
        private static async void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            try
            {
                if (args.Source is not IDMFFileList fileList)
                {
                    Logging.LogWarning("Source is not IDMFFileList");
                    return;
                }

                // The selection is materialized up front so the running send works on a fixed list
                // of items.
                IList<IDMFFileListItem> selectedItems = fileList.SelectedItems?.ToList() ?? new List<IDMFFileListItem>();

                if (!selectedItems.Any())
                {
                    Logging.LogInformation("No items selected.");
                    return;
                }

                var progressWindow = new ProgressWindow();
                progressWindow.Show();
                // The progress window stays open until every download, conversion and the mail
                // step have finished.
                await SendAsPdfAsync(selectedItems);
                progressWindow.Close();
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
            }
        }

        /// <summary>
        /// Prefers the item's own SitePath. Otherwise it resolves the site from the parent folder
        /// of the file URL and takes the first value of the lookup, so a file at .../Shared
        /// Documents/a.docx is looked up by .../Shared Documents. Items with no URL give an empty
        /// string.
        /// </summary>
        private static async Task<string> GetWebUrlForSelectedItemAsync(IDMFFileListItem item)
        {

            string webUrl = item.SitePath;

            if (!string.IsNullOrWhiteSpace(webUrl))
            {
                return webUrl;
            }

            string itemUrl = item.FullFilePath;

            if (string.IsNullOrWhiteSpace(itemUrl))
            {
                Logging.LogWarning("Selected item has an empty URL!");
                return string.Empty;
            }

            string parentFolderUrl = UrlUtility.GetParentUrl(itemUrl);

            var result = await CommonCommandUtility.GetContextUrlsAsync(parentFolderUrl);

            return result.Item1;
        }

        private static async Task SendAsPdfAsync(IEnumerable<IDMFFileListItem> selectedItems)
        {
            try
            {
                // Select starts every item's task at once and ToList keeps those same task
                // objects, so files download and convert concurrently and are later read in
                // selection order.
                var tasks = selectedItems.Select(DownloadAndConvertFileAsync).ToList();

                await Task.WhenAll(tasks);

                List<string> filesToEmail = new List<string>();

                foreach (var task in tasks)
                {
                    // The tasks are already complete after WhenAll, so these awaits only collect
                    // results; empty paths mark items that failed.
                    var filePath = await task;
                    if (!string.IsNullOrWhiteSpace(filePath))
                    {
                        filesToEmail.Add(filePath);
                    }
                }

                // No mail is opened when nothing converted.
                if (filesToEmail.Any())
                {
                    await CreateNewEmailWithAttachmentsAsync(filesToEmail);
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                // Any failure here shows a generic warning whose title combines the email-files
                // resource with "PDF".
                MessageBox.Show(Application.Current.Resources["_DMF__GenericError"].ToString(), string.Format("{0} PDF", Application.Current.Resources["_DMF__EmailFiles"]), MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Returns the PDF path, or an empty string when the download yields no file, the
        /// conversion yields no path, or anything throws. Catching here means one item's exception
        /// never faults the caller's Task.WhenAll.
        /// </summary>
        private static async Task<string> DownloadAndConvertFileAsync(IDMFFileListItem item)
        {
            try
            {
                string itemUrl = item.FullFilePath;
                string webUrl = await GetWebUrlForSelectedItemAsync(item);

                string tempPath = FileHelper.CreateUniqueTempDirectory();
                Directory.CreateDirectory(tempPath);

                IList<string> downloadedFiles;

                // The registry setting chooses whether the download keeps the SharePoint file
                // name; either way only this one URL is requested, so only the first returned path
                // is used.
                if (RegistryUtility.UseOriginalFileNameForInsertAttachment)
                {
                    downloadedFiles = await FileHelper.DownloadFilesWithOriginalFileNamesFromSharePointAsync(webUrl, new[] { itemUrl }, tempPath);
                }
                else
                {
                    downloadedFiles = await FileHelper.DownloadFilesFromSharePointAsync(webUrl, new[] { itemUrl }, tempPath);
                }

                string? downloadedFilePath = downloadedFiles.FirstOrDefault();

                if (string.IsNullOrWhiteSpace(downloadedFilePath) || !File.Exists(downloadedFilePath))
                {
                    return string.Empty;
                }

                string pdfPath = await FileHelper.ConvertFileToPDFAsync(downloadedFilePath);

                // On success the temp directory is kept because the attachment step still needs
                // the file, and that step deletes the PDF's parent directory once the file is
                // attached.
                if (!string.IsNullOrEmpty(pdfPath))
                {
                    return pdfPath;
                }
                Logging.LogError($"Failed to convert file '{downloadedFilePath}' to PDF.");
                // A failed conversion removes the temp directory here, since no later step
                // receives its path.
                FileHelper.DeleteDirectory(tempPath);
                return string.Empty;
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                return string.Empty;
            }
        }

        private static async Task CreateNewEmailWithAttachmentsAsync(IList<string> filesToEmail)
        {

            // The Outlook interop work runs on a thread-pool thread so the UI thread stays
            // responsive while files are attached.
            await Task.Run(() =>
            {
                var outlook = OutlookApplicationHelper.GetApplication();
                Microsoft.Office.Interop.Outlook.MailItem mailItem = (Microsoft.Office.Interop.Outlook.MailItem)outlook.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem);
                mailItem.Subject = string.Empty;

                foreach (var filePath in filesToEmail)
                {
                    if (!string.IsNullOrWhiteSpace(filePath))
                    {
                        // The parent directory is captured first so it can be removed whether or
                        // not the file still exists.
                        string parentDir = Directory.GetParent(filePath)?.FullName ?? string.Empty;

                        if (!File.Exists(filePath))
                        {
                            FileHelper.DeleteDirectory(parentDir);
                            continue;
                        }

                        // olByValue embeds a copy of the file in the message, which is why its
                        // directory can be deleted right after.
                        mailItem.Attachments.Add(filePath, Microsoft.Office.Interop.Outlook.OlAttachmentType.olByValue, Type.Missing, Type.Missing);

                        FileHelper.DeleteDirectory(parentDir);
                    }
                }
                // Opens the draft in an inspector window so the user can address and send it; the
                // code itself never sends the mail.
                mailItem.GetInspector.Activate();
            });
        }
    }
}
