using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;
using DMFUtilities;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Profiling;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceProxy.Cache;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions.FileOperations;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.WebServices.DMF.EDLS;

namespace RallaVik.DMF.FileOperations
{
    /// <summary>
    /// Uploads local files into one list or folder. Each file goes through the local service's upload job
    /// (FileTransferClient); properties travel as &lt;properties&gt;&lt;property name=".."&gt; XML with the "ows_" prefix removed.
    /// The upload opens no window; afterwards, unless DelayConfirm (the caller confirms), UploadCompleteDialog reports a
    /// failure, or a success when the user wants to be told (InformOfGoodSave).
    /// </summary>
    public class ListFileUploader : IOperation, IDisposable
    {
        public delegate void UploadCompleteEventHandler(object sender, UploadCompleteEventArgs e);

        public event UploadCompleteEventHandler uploadCompleted;

        protected string listPath;
        protected string listTitle;
        public object args;
        protected readonly ManualResetEvent confirmDlgWait = new ManualResetEvent(false);
        protected string currentLocalFileName;
        protected int remainingFilesMetadataPrompt;
        protected int remainingFilesVersionPrompt;
        protected int remainingFilesDuplicatePrompt;
        /// <summary>Set by a prompt's "cancel the remaining files"; derived uploaders reset it per upload.</summary>
        protected bool cancelRemaining;
        /// <summary>The content type names e-mails are filed with by default (derived uploaders; empty for none).</summary>
        protected string DefaultEmailContentTypeNames = string.Empty;
        /// <summary>The destination's existing items, for the duplicate checks of derived uploaders.</summary>
        protected readonly ListItemCache listItemCache = new ListItemCache();
        private bool _deleteLocalFiles;
        private CancellationTokenSource _cancellation = new CancellationTokenSource();

        public ListFileUploader(string listPath, string listTitle, Server server)
        {
            this.listPath = listPath;
            this.listTitle = listTitle;
            Server = server;
        }

        public ListFileUploader(string listPath, string listTitle, string serverUrl)
            : this(listPath, listTitle, ServerCollection.Current[serverUrl])
        {
        }

        public ListFileUploader(ImvSpList list, Server server) : this(list.ListUrl, list.Title, server)
        {
            List = list;
            WebUrl = list.WebUrl;
        }

        public ListFileUploader(FolderVM folder, string listTitle, Server server) : this(folder.Path, listTitle, server)
        {
        }

        public Server Server { get; }
        public string ServerUrl => Server?.path?.OriginalString;
        public string WebUrl { get; set; }
        public ImvSpList List { get; protected set; }
        public string UrlDisplayName { get; set; }
        public bool DelayConfirm { get; set; }
        public bool IsBounceFile { get; set; }
        public bool Cancelled { get; private set; }
        public bool ReturnBeforeUploading { get; set; }
        public bool OfflineUploadMode { get; set; }
        public bool NewFoldersCreated { get; protected set; }
        public int TotalCount { get; set; }
        /// <summary>Ctrl held when the items were dropped (the drop copies instead of moving).</summary>
        public bool IsCtrlKeyPressedOnDrop { get; set; }
        /// <summary>The error that stopped the whole upload, if any.</summary>
        public Exception Error { get; protected set; }
        /// <summary>The plug-ins told about each new upload (IMetadataProvider.OnNewUpload).</summary>
        protected WPFExtensions.MetadataProviders MetadataProviders => _metadataProviders ?? (_metadataProviders = ExtensibilityUtility.Import<WPFExtensions.MetadataProviders>());
        private WPFExtensions.MetadataProviders _metadataProviders;
        /// <summary>The folder where files are prepared before they are sent.</summary>
        protected string TempFilePath => WindowsUtils.TempLocation();
        public string DestinationTitle => listTitle;
        public string DestinationPath => listPath;
        public string OperationType { get; set; }
        public string OperationVerb { get; set; }
        public List<IUploadFileInfo> UploadFileInfos { get; } = new List<IUploadFileInfo>();
        public List<IUploadFileInfo> CancelledFileInfos { get; } = new List<IUploadFileInfo>();
        public List<Guid> UploadedGuids { get; } = new List<Guid>();
        /// <summary>The destination list's document content types (with their lookup choices), read by InitializeAsync.</summary>
        public List<miveRenContentType> ContentTypes { get; protected set; } = new List<miveRenContentType>();
        private List<FieldValue> _reusedFieldValues;

        /// <summary>Reads the list's details through the local service; List stays null when the location is no list.</summary>
        public virtual async Task InitializeAsync()
        {
            try
            {
                var details = await Task.Run(() => new DMFServiceClient(listPath, Server).GetListDetailsFromURL(listPath));
                if (details?.FirstChild != null && details.FirstChild.Attributes?["name"] != null)
                {
                    List = new miveRenList(details.FirstChild, listPath);
                    WebUrl = WebUrl ?? List.WebUrl;
                }
                if (List != null)
                    ContentTypes = await ContentTypeHelper.GetDocumentContentTypesAsync(List, listPath, Server);
            }
            catch (Exception ex)
            {
                Trace.WriteError(ex);
            }
        }

        /// <summary>Adds the original file's properties the new ones lack (names compared as the dictionary compares them).</summary>
        public Dictionary<string, string> InitializeServerProperties(Dictionary<string, string> properties, Dictionary<string, string> originalFileProperties)
        {
            foreach (var property in originalFileProperties ?? new Dictionary<string, string>())
                if (!properties.ContainsKey(property.Key))
                    properties.Add(property.Key, property.Value);
            return properties;
        }

        /// <summary>
        /// Whether the file cannot be filed without asking: the list has several content types and
        /// the file names none, or a required field that is prompted for has no value and no default.
        /// Duplicates (dontPrompt) are the caller's concern.
        /// </summary>
        protected Task<bool> IsProfilingRequiredAsync(UploadFileInfo uploadInfo, Server server, bool dontPrompt)
        {
            var values = uploadInfo.values ?? new Dictionary<string, string>();
            string contentTypeName = GetValue(values, "ContentType") ?? GetValue(values, "Content Type");
            if (ContentTypes.Count > 1 && string.IsNullOrEmpty(contentTypeName))
                return Task.FromResult(true);
            var contentType = ContentTypes.FirstOrDefault(ct => ct.Name == contentTypeName) ?? ContentTypes.FirstOrDefault();
            return Task.FromResult(contentType != null && contentType.Fields.Any(f => f.Required && string.IsNullOrEmpty(f.DefaultValue) &&
                string.IsNullOrEmpty(GetValue(values, f.InternalName)) && WPFExtensions.MetadataFieldUtilities.showPromptForField(new FieldValue(f))));
        }

        /// <summary>
        /// Takes the file's properties into its values. Where there is something to ask (a duplicate to be put to the user,
        /// i.e. not dontPrompt, or a library that requires profiling) the user is asked (PropertyDiscoveryWindow), and a
        /// cancel cancels the file; otherwise (automatic filing) the properties the file brings are taken with the content
        /// type the prompt would select, and no window opens. Once the user chose to reuse the properties, the next files
        /// get them without a prompt unless forcePrompt. Returns whether the properties are being reused.
        /// </summary>
        protected async Task<bool> PromptMetadataAsync(UploadFileInfo uploadInfo, bool forcePrompt, Server server, bool dontPrompt)
        {
            uploadInfo.values = uploadInfo.values ?? new Dictionary<string, string>();
            if (_reusedFieldValues == null || forcePrompt)
            {
                var prompter = new WPFExtensions.MetadataPrompter(List, new ListsServiceClient(listPath, Server), server, Server)
                {
                    FileName = uploadInfo.fileName,
                    ListItem = uploadInfo.listItem,
                    ContentTypes = ContentTypes.Select(ct => ct.Clone()).ToList(),
                    Values = uploadInfo.values,
                    ContentTypeOrder = ContentTypes.Select(ct => ct.Id).ToList(),
                };
                List<FieldValue> fieldValues;
                if (dontPrompt && !await IsProfilingRequiredAsync(uploadInfo, server, dontPrompt))
                {
                    var (contentType, values) = prompter.GetValuesWithoutPrompt();
                    fieldValues = values.Where(WPFExtensions.MetadataFieldUtilities.showPromptForField)
                        .Concat(contentType == null ? new List<FieldValue>() : FieldValue.CreateForContentType(contentType)).ToList();
                }
                else
                {
                    await prompter.InitializeAsync();
                    fieldValues = ShowPropertyDiscovery(prompter);
                    if (fieldValues == null)
                    {
                        uploadInfo.cancelled = true;
                        return false;
                    }
                }
                uploadInfo.fieldValues = fieldValues;
            }
            else
                uploadInfo.fieldValues = _reusedFieldValues;

            foreach (var fieldValue in uploadInfo.fieldValues)
                uploadInfo.values["ows_" + fieldValue.Field.InternalName] = fieldValue.Value;
            uploadInfo.metadataComplete = true;
            return _reusedFieldValues != null;
        }

        /// <summary>
        /// The prompt's window (WPF, so in a method of its own that only the prompting path calls): the values the user
        /// chose, kept for the next files when the user chose to reuse them; null when the user cancelled.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private List<FieldValue> ShowPropertyDiscovery(WPFExtensions.MetadataPrompter prompter)
        {
            prompter.PropertyDiscovery.FileCount = remainingFilesMetadataPrompt - 1;
            new WPFExtensions.Windows.PropertyDiscoveryWindow(prompter.PropertyDiscovery, OutlookFileType.File).ShowDialog();
            if (prompter.IsCancelled)
                return null;
            var fieldValues = prompter.PropertyDiscovery.FieldValues.Where(WPFExtensions.MetadataFieldUtilities.showPromptForField)
                .Concat(FieldValue.CreateForContentType(prompter.PropertyDiscovery.SelectedContentType)).ToList();
            _reusedFieldValues = prompter.PropertyDiscovery.reuseProperties() ? fieldValues : null;
            return fieldValues;
        }

        private static string GetValue(IDictionary<string, string> values, string internalName) =>
            values.TryGetValue("ows_" + internalName, out var value) || values.TryGetValue(internalName, out value) ? value : null;

        public void DeleteLocalFilesOnComplete(bool delete = true) => _deleteLocalFiles = delete;

        /// <summary>
        /// Uploads the files one after another, once the user was asked about duplicates and missing properties
        /// (PromptBeforeSendingAsync; not for a document an Office add-in sends back to its own place); false (and no
        /// upload, no event) for an empty list.
        /// </summary>
        public virtual async Task<bool> UploadFilesAsync(List<FileWithProperties> files)
        {
            if (files == null || files.Count == 0)
                return false;

            foreach (var file in files)
                UploadFileInfos.Add(new UploadFileInfo(file) { ListPath = listPath });
            TotalCount = UploadFileInfos.Count;
            if (!IsBounceFile)
                await PromptBeforeSendingAsync();
            await SendFilesAsync(true);
            return true;
        }

        /// <summary>
        /// Before any file is sent: unless the user turned duplicate prompts off (DontPromptToOverwriteDuplicates), every
        /// file is checked against the destination (a file of its name there, through the local service; a file of the same
        /// content when the hash check is on; a file of the same ID value when the caller gave one), then each file with
        /// duplicates is put to the user (FileDuplicatePrompt: OK uploads it, over a file of its name as a new version, with
        /// the check-in prompt when version comments are asked for; Cancel skips it; the answer may be kept for the
        /// remaining files). Then the properties of each file going ahead are asked where the library requires them.
        /// </summary>
        protected async Task PromptBeforeSendingAsync()
        {
            var infos = UploadFileInfos.OfType<UploadFileInfo>().Where(i => i.Error == null && !i.cancelled).ToList();
            bool dontPrompt = DMFSettings.Current.DontPromptToOverwriteDuplicates.Value;
            if (!dontPrompt)
            {
                await Task.Run(() => infos.ForEach(FindDuplicates));
                var duplicates = infos.Where(i => i.FileExists == true || i.DestinationHashDuplicates?.Files.Count > 0 || i.DestinationIDDuplicates?.Files.Count > 0).ToList();
                remainingFilesDuplicatePrompt = duplicates.Count;
                bool? answerForRemaining = null;
                foreach (var info in duplicates)
                {
                    bool upload = answerForRemaining ?? PromptDuplicate(info, ref answerForRemaining);
                    remainingFilesDuplicatePrompt--;
                    if (!upload)
                    {
                        info.cancelled = true;
                        info.CancelReason = CancelReasons.UserDuplicate;
                    }
                    else if (DMFSettings.Current.PromptVersionComments.Value)
                    {
                        bool versionCancelled = false;
                        PromptVersionDialog(info, ref versionCancelled);
                        if (versionCancelled)
                        {
                            Cancel();
                            return;
                        }
                    }
                }
            }

            var going = infos.Where(i => !i.cancelled).ToList();
            remainingFilesMetadataPrompt = going.Count;
            foreach (var info in going)
            {
                if (await IsProfilingRequiredAsync(info, Server, dontPrompt))
                    await PromptMetadataAsync(info, false, Server, dontPrompt);
                remainingFilesMetadataPrompt--;
            }
        }

        private void FindDuplicates(UploadFileInfo info)
        {
            bool exists = false;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => exists = proxy.FileExists(WebUrl, info.destinationFilePath));
            info.FileExists = exists;
            if (List == null)
                return;
            if (DMFRegistryInterface.GetHashDuplicateCheck())
                info.DestinationHashDuplicates = DuplicateChecker.CheckHashDuplicates(WebUrl, List, FileUtils.HashFile(info.localFile.FullName), Server);
            if (!string.IsNullOrEmpty(info.duplicateCheckValues?.IdColumn) && !string.IsNullOrEmpty(info.duplicateCheckValues.Id))
                info.DestinationIDDuplicates = DuplicateChecker.CheckIDDuplicates(WebUrl, List, info.duplicateCheckValues.IdColumn, info.duplicateCheckValues.Id, Server);
        }

        /// <summary>Whether the user lets the file with duplicates go; the answer is kept for the remaining files when asked to.</summary>
        private bool PromptDuplicate(UploadFileInfo info, ref bool? answerForRemaining)
        {
            var prompt = new WPFExtensions.FileDuplicatePrompt(info.DuplicateLocations ?? new List<DuplicateLocation>(), remainingFilesDuplicatePrompt - 1,
                info.destinationFilePath, info.DestinationHashDuplicates, info.DestinationIDDuplicates);
            bool upload = prompt.ShowDialog() == true;
            if (prompt.Reuse)
                answerForRemaining = upload;
            return upload;
        }

        /// <summary>
        /// Uploads the files and folders at the paths (as a drop or Send To passes them): each folder is created under the
        /// destination through the local service, its sub-folders within it, and its files go into it. False (nothing
        /// uploaded) when the paths hold no file.
        /// </summary>
        public Task<bool> UploadFilesAndFoldersAsync(IEnumerable<string> paths)
        {
            var files = new List<FileWithProperties>();
            foreach (string path in paths ?? Enumerable.Empty<string>())
            {
                if (File.Exists(path))
                    files.Add(new FileWithProperties(new FileInfo(path), Server));
                else if (Directory.Exists(path))
                    AddFolder(new DirectoryInfo(path), string.Empty, files);
            }
            return UploadFilesAsync(files);
        }

        private void AddFolder(DirectoryInfo folder, string parentPath, List<FileWithProperties> files)
        {
            string relativePath = string.IsNullOrEmpty(parentPath) ? folder.Name : parentPath + "/" + folder.Name;
            string serverRelativeUrl = Uri.UnescapeDataString(new Uri(listPath.TrimEnd('/') + "/" + relativePath).AbsolutePath);
            int itemId = -1;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => itemId = proxy.CreateNewFolder(WebUrl, serverRelativeUrl));
            if (itemId > 0)
                NewFoldersCreated = true;
            else
                Trace.WriteWarning($"Folder {serverRelativeUrl} not created (it may exist); its files are uploaded into it.");
            files.AddRange(folder.GetFiles().Select(f => new FileWithProperties(f, Server) { RelativeContainerPath = relativePath }));
            foreach (var subFolder in folder.GetDirectories())
                AddFolder(subFolder, relativePath, files);
        }

        /// <summary>
        /// Uploads prepared files, each with the upload entry the caller made for it in uploadInfos (matched by local
        /// file) or else a plain one; no files, no upload. A failure is kept in Error.
        /// </summary>
        public async Task UploadOutlookFilesAsync(List<FileWithProperties> files, List<UploadFileInfo> uploadInfos)
        {
            try
            {
                if (files == null || files.Count == 0)
                    return;
                foreach (var file in files)
                {
                    var info = uploadInfos?.FirstOrDefault(i => i.localFile?.FullName == file.File.FullName) ?? new UploadFileInfo(file);
                    info.ListPath = listPath;
                    UploadFileInfos.Add(info);
                }
                TotalCount = UploadFileInfos.Count;
                await SendFilesAsync(true);
            }
            catch (Exception ex)
            {
                Trace.WriteError(ex);
                Error = ex;
            }
        }

        /// <summary>The files that can go (no error, not cancelled), by destination path, with their local paths.</summary>
        protected Dictionary<string, string> ValidateUpload(Server server)
        {
            var valid = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (var info in UploadFileInfos.OfType<UploadFileInfo>().Where(i => i.Error == null && !i.cancelled))
            {
                info.ListPath = info.ListPath ?? listPath;
                if (!valid.ContainsKey(info.destinationFilePath))
                    valid.Add(info.destinationFilePath, info.localFile?.FullName);
            }
            return valid;
        }

        /// <summary>
        /// Asks for the check-in type and comment of a file that already exists in the destination; a cancel stops the
        /// prompts (cancelled).
        /// </summary>
        protected void PromptVersionDialog(UploadFileInfo uploadInfo, ref bool cancelled)
        {
            if (uploadInfo.FileExists != true)
                return;
            var dialog = new WPFExtensions.Windows.Dialogs.CheckInDialog(uploadInfo.fileName);
            dialog.ShowDialog();
            if ((int)dialog.Result.checkInType == -1)
                cancelled = true;
            else
                uploadInfo.checkInDialogResult = dialog.Result;
        }

        /// <summary>
        /// Adds each property under the destination's other name for it (display name ↔ internal name of the list's
        /// fields), so it is set whichever name the caller used; with overwrite an existing value is replaced.
        /// </summary>
        protected void AddAlternateNamedProperties(List<IUploadFileInfo> infos, bool overwrite)
        {
            var fields = ContentTypes.SelectMany(ct => ct.Fields).ToList();
            foreach (var info in infos.OfType<UploadFileInfo>().Where(i => i.values != null))
                foreach (var value in info.values.ToList())
                {
                    string name = value.Key.StartsWith("ows_", StringComparison.OrdinalIgnoreCase) ? value.Key.Substring(4) : value.Key;
                    var field = fields.FirstOrDefault(f => string.Equals(f.DisplayName, name, StringComparison.OrdinalIgnoreCase));
                    if (field == null || string.Equals(field.InternalName, name, StringComparison.OrdinalIgnoreCase))
                        continue;
                    if (overwrite || !info.values.ContainsKey("ows_" + field.InternalName))
                        info.values["ows_" + field.InternalName] = value.Value;
                }
        }

        protected async Task SendFilesAsync(bool showUploadDialog)
        {
            foreach (var info in UploadFileInfos.ToList())
            {
                // Entries cancelled beforehand (e.g. by a derived uploader's prompts) stay listed for the
                // confirmation; a cancel of the whole upload moves the rest to CancelledFileInfos.
                if (Cancelled)
                {
                    info.Cancelled = true;
                    UploadFileInfos.Remove(info);
                    CancelledFileInfos.Add(info);
                    continue;
                }
                if (await info.ShouldSkipUploadAsync(this))
                    continue;
                try
                {
                    info.ProcessFile(WindowsUtils.TempLocation());
                    currentLocalFileName = info.localFile.Name;
                    var job = await FileTransferClient.UploadAsync(new UploadJobCreationInfo
                    {
                        SourceUrlOrPath = info.localFile.FullName,
                        UploadUrl = info.destinationFilePath,
                        WebUrl = WebUrl,
                        XmlPropertyUpdates = info.updateXml as XmlElement ?? CreatePropertyXml(info.values),
                        CallbackId = Guid.NewGuid(),
                        CheckInType = (int)info.checkInDialogResult.checkInType,
                        CheckInComments = info.checkInDialogResult.Comment,
                    }, _cancellation.Token);
                    info.Cancelled = job.IsCanceled;
                    info.Success = job.IsCompletedSuccessfully;
                    if (Guid.TryParse(job.Result?.UniqueId, out var uniqueId))
                        UploadedGuids.Add(uniqueId);
                    if (info.Success && _deleteLocalFiles)
                        File.Delete(info.localFile.FullName);
                }
                catch (Exception ex)
                {
                    Trace.WriteError(ex);
                    info.Error = ex;
                }
            }

            confirmDlgWait.Set();
            RaiseUploadCompletedEvent();
            if (!DelayConfirm && showUploadDialog && (UploadFileInfos.Any(i => !i.Success) || ShowUserNotificationAfterSaveOperation()))
                ShowConfirmDialog();
        }

        /// <summary>Whether a save that went well is still confirmed (the "don't show again" box of the dialog clears it).</summary>
        protected bool ShowUserNotificationAfterSaveOperation() => DMFSettings.Current.InformOfGoodSave.Value;

        private static XmlElement CreatePropertyXml(Dictionary<string, string> values)
        {
            var document = new XmlDocument();
            var root = document.AppendChild(document.CreateElement("properties"));
            foreach (var value in values ?? new Dictionary<string, string>())
            {
                var name = value.Key.StartsWith("ows_", StringComparison.OrdinalIgnoreCase) ? value.Key.Substring(4) : value.Key;
                if (root.SelectSingleNode($"property[@name='{name.Replace("'", "")}']") != null)
                    continue;
                var property = document.CreateElement("property");
                property.SetAttribute("name", name);
                property.InnerText = value.Value ?? string.Empty;
                root.AppendChild(property);
            }
            return document.DocumentElement;
        }

        public void ShowConfirmDialog()
        {
            using (var dialog = new WPFExtensions.UploadCompleteDialog(UploadFileInfo.GetWpfList(UploadFileInfos)))
                dialog.ShowDialog();
        }

        public virtual void Cancel()
        {
            Cancelled = true;
            _cancellation.Cancel();
        }

        public virtual void RaiseUploadCompletedEvent()
        {
            uploadCompleted?.Invoke(this, new UploadCompleteEventArgs(this, listPath, listTitle, List?.webID.ToString() ?? string.Empty, ServerUrl) { Cancel = Cancelled, Args = args });
        }

        public void Dispose()
        {
            uploadCompleted = null;
            UploadFileInfos.ForEach(i => i.Dispose());
            CancelledFileInfos.ForEach(i => i.Dispose());
            UploadFileInfos.Clear();
            CancelledFileInfos.Clear();
            _cancellation.Dispose();
            confirmDlgWait.Dispose();
        }

        public class UploadCompleteEventArgs : EventArgs
        {
            public UploadCompleteEventArgs(ListFileUploader lfu, string listPath, string listTitle, string webId, string serverUrl)
            {
                Lfu = lfu;
                ListPath = listPath;
                ListTitle = listTitle;
                WebId = webId;
                ServerUrl = serverUrl;
            }

            public ListFileUploader Lfu { get; }
            public string ListPath { get; }
            public string ListTitle { get; }
            public string WebId { get; }
            public string ServerUrl { get; }
            public bool Cancel { get; set; }
            public object Args { get; set; }
        }

        public class DuplicateCheckValues
        {
            public string IdColumn { get; set; }
            public string Id { get; set; }
        }

        public class FileWithProperties
        {
            public FileWithProperties(FileInfo file) : this(file, null, null)
            {
            }

            public FileWithProperties(FileInfo file, Server server) : this(file, null, server)
            {
            }

            public FileWithProperties(FileInfo file, IDictionary<string, string> values, Server server)
            {
                File = file;
                Server = server;
                Values = values as Dictionary<string, string> ?? new Dictionary<string, string>(values ?? new Dictionary<string, string>(), StringComparer.OrdinalIgnoreCase);
            }

            public FileInfo File { get; }
            public Server Server { get; }
            public Dictionary<string, string> Values { get; }
            public DuplicateCheckValues DuplicateCheckValues { get; set; } = new DuplicateCheckValues();
            /// <summary>The folder (below the destination, "/"-separated) the file goes into; none for the destination itself.</summary>
            public string RelativeContainerPath { get; set; }
            /// <summary>What the caller maps the file back to (an Outlook item's entry ID).</summary>
            public object Arg { get; set; }
            /// <summary>An error the file's upload entry starts with, so the file is reported and not sent.</summary>
            public Exception ForcedError { get; private set; }

            public void ForceError(Exception error) => ForcedError = error;

            /// <summary>Sets the file's tracking-tag column as OutlookItemsUtils.SetMvTrackingTagColumn does for e-mail properties.</summary>
            public void SetMvTrackingTagColumn(string trackingServer, string predictiveFilingType, string mvTag)
            {
                if (!string.IsNullOrEmpty(trackingServer) && (predictiveFilingType == PredictiveFilingType.Keywords_Groups.ToString() || predictiveFilingType == "1"))
                    Values["ows_mvTrackingTag"] = mvTag;
            }
        }

        /// <summary>One file of an upload: where it comes from, where it goes, its properties and its outcome.</summary>
        public class UploadFileInfo : IUploadFileInfo
        {
            public UploadFileInfo(FileWithProperties file)
            {
                localFile = file.File;
                fileName = file.File.Name;
                values = file.Values;
                duplicateCheckValues = file.DuplicateCheckValues;
                RelativeContainerPath = file.RelativeContainerPath;
                arg = file.Arg;
                Error = file.ForcedError;
            }

            public static List<IUploadFileInfo> GetWpfList(IEnumerable<IUploadFileInfo> infos) => infos.ToList();

            public bool? FileExists { get; set; }
            public object arg { get; set; }
            public OutlookFileType OutlookFileType { get; set; } = OutlookFileType.File;
            public CancelReasons CancelReason { get; set; }
            public CheckInDialogResult checkInDialogResult { get; set; } = new CheckInDialogResult { checkInType = CheckInDialogResult.CheckInTypeEnum.MajorType };
            public string ListPath { get; set; }
            public string RelativeContainerPath { get; set; }
            public string fileName { get; set; }
            public string FileExtension => Path.GetExtension(fileName ?? string.Empty);
            public string destinationFilePath => string.Join("/", new[] { ListPath?.TrimEnd('/'), RelativeContainerPath?.Trim('/'), fileName }.Where(p => !string.IsNullOrEmpty(p)));
            public FileDuplicates DestinationHashDuplicates { get; set; }
            public IDDuplicates DestinationIDDuplicates { get; set; }
            public DuplicateCheckValues duplicateCheckValues { get; set; }
            public List<DuplicateLocation> DuplicateLocations { get; set; }
            public PrincipalPermissionCollection EdlsPermissions { get; set; }
            public string ErrorCode { get; set; }
            public Exception Error { get; set; }
            public bool FailedToDecrypt { get; set; }
            public bool IsAutomaticFiling { get; set; }
            public FileInfo localFile { get; set; }
            public bool metadataComplete { get; set; }
            public bool SearchDuplicate { get; set; }
            public XmlNode updateXml { get; set; }
            public Dictionary<string, string> values { get; set; }
            public List<FieldValue> fieldValues { get; set; } = new List<FieldValue>();
            public miveRenListItem listItem { get; set; }
            public bool cancelled { get; set; }
            public bool Success { get; set; }

            bool IFileUpload.Cancelled { get => cancelled; set => cancelled = value; }
            string IFileUpload.DestinationFilePath { get => destinationFilePath; set => fileName = value?.Substring(value.LastIndexOf('/') + 1); }
            string IFileUpload.LocalFilePath => localFile?.FullName;
            bool IFileUpload.MetadataComplete { get => metadataComplete; set => metadataComplete = value; }
            XmlNode IFileUpload.UpdateXml { get => updateXml; set => updateXml = value; }
            IDictionary<string, string> IFileUpload.Values => values;
            IEnumerable<IFieldValue> IFileUpload.FieldValues => fieldValues;
            string IFileUpload.FileName { get => fileName; set => fileName = value; }
            ISPListItem IFileUpload.ListItem => listItem;
            FileInfo IFileUpload.File { get => localFile; set => localFile = value; }

            /// <summary>Prepares the local file before it is sent; a plain file needs nothing.</summary>
            public virtual void ProcessFile(string tempFilePath)
            {
            }

            public virtual Task<bool> ShouldSkipUploadAsync(ListFileUploader lfu) => Task.FromResult(cancelled);

            public virtual void Dispose()
            {
                values = null;
                fieldValues = null;
                updateXml = null;
            }
        }
    }
}
