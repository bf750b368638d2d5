using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Runtime.Serialization;
using System.Threading.Tasks;
using System.Xml;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.Types
{
    /// <summary>
    /// One row of the file list: a document, folder, recent, search, recycled or shared item. Sent by the
    /// local service, so every stored value is a data member.
    /// </summary>
    [DataContract]
    public class FileListItem : IDMFFileListItem, INotifyPropertyChanged
    {
        private bool _noLongerExists;

        public event PropertyChangedEventHandler PropertyChanged;

        [DataMember] public ItemTypes BaseItemType { get; set; } = ItemTypes.Default;
        [DataMember] public bool CanAdd { get; set; }
        [DataMember] public bool CanDelete { get; set; }
        [DataMember] public bool CanDeleteVersions { get; set; }
        [DataMember] public bool CanEdit { get; set; }
        [DataMember] public bool CanRead { get; set; }
        [DataMember] public bool CanRename { get; set; }
        [DataMember] public string CheckedOutStatus { get; set; }
        [DataMember] public bool CheckedOutToMe { get; set; }
        [DataMember] public string ContainerPath { get; set; }
        [DataMember] public List<string> DetailedVersionDescriptions { get; set; }
        [DataMember] public string FileName { get; set; }
        [DataMember] public string FullFilePath { get; set; }
        [DataMember] public bool HasVersions { get; set; }
        [DataMember] public bool IsThumbnailItem { get; set; }
        [DataMember] public string IconOverlay { get; set; }
        [DataMember] public string ItemID { get; set; }
        [DataMember] public XmlElement ItemXML { get; set; }
        [DataMember] public string Modified { get; set; }
        [DataMember] public string RootServerURL { get; set; }
        [DataMember] public string SitePath { get; set; }
        [DataMember] public string Title { get; set; }
        [DataMember] public string UniqueID { get; set; }
        [DataMember] public string WebAppURL { get; set; }
        [DataMember] public string ItemCulture { get; set; }
        [DataMember] public string ListID { get; set; }
        // The list item's ID and its list's title (filled for SharePoint items, SPFileItem).
        [DataMember] public int ID { get; set; }
        [DataMember] public string ParentListName { get; set; }
        [DataMember] public int ServerLCID { get; set; }
        // The versions of the item by number, filled by the file list when it lists them (not sent by the service).
        public RallaVik.SharePoint.Types.SerializableDictionary<string, RallaVik.SharePoint.Types.miveRenFileVersion> VersionHistoryURL { get; set; }
        [DataMember] public bool IsLink { get; set; }
        [DataMember] public bool ShowOpenVersionsOnMenu { get; set; }
        [DataMember] public Dictionary<string, FileItemField> Fields { get; set; } = new Dictionary<string, FileItemField>();

        [DataMember]
        public bool NoLongerExists
        {
            get => _noLongerExists;
            set { _noLongerExists = value; OnPropertyChanged(nameof(NoLongerExists)); }
        }

        public bool HighlightCheckedOutStatus => !string.IsNullOrEmpty(CheckedOutStatus);
        public virtual bool HighlightDeclaredAsRecordStatus => false;
        public virtual bool HighlightOnHoldStatus => false;
        public bool IsDummyFileListItem => this is DummyFileListItem;

        /// <summary>
        /// The item that holds the real data: the item itself, or for wrapper items the item they wrap.
        /// </summary>
        public virtual FileListItem GetActualItem() => this;

        /// <summary>
        /// Item-specific plug-in commands; plain items add none (the list adds the general ones).
        /// </summary>
        public virtual IEnumerable<IExternalItemCommandDefinition> GetCommands() => null;

        public virtual string GetIconOverlay() => IconOverlay;

        /// <summary>
        /// "FOLDER", "DOCSET", "ONENOTE" for the containers with their own icon; empty for files.
        /// </summary>
        public virtual string GetBaseIconName() => string.Empty;

        /// <summary>
        /// For a link item (.url) the target's name, so the icon of the linked file is shown; else the file name.
        /// </summary>
        public virtual string GetLinkItemFilename() => FileName;

        /// <summary>
        /// The address a link item points at; other items open by their own path.
        /// </summary>
        public virtual string GetLinkItemShortcutUrl() => FullFilePath;

        /// <summary>
        /// The user holds the permissions the plug-in command requires on this item; items without SharePoint
        /// permissions of their own answer for the item they stand for.
        /// </summary>
        public virtual bool GenericPermission(IDMFCommand command)
        {
            var actual = GetActualItem();
            return actual == this || actual.GenericPermission(command);
        }

        /// <summary>
        /// Downloads the file to localPath through the local service; the id groups the downloads of one job.
        /// </summary>
        public virtual Task Download(string localPath, Guid id)
        {
            var source = GetActualItem().FullFilePath;
            Directory.CreateDirectory(Path.GetDirectoryName(localPath));
            return Task.Run(() => LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => proxy.DownloadFileSync(source, localPath, id)));
        }

        /// <summary>
        /// Returns true when the list must be refreshed afterwards; plain items have no permissions to manage.
        /// </summary>
        public virtual bool ManagePermissions() => false;

        public virtual Task OpenAsync() => OpenFileHelper.Current.OpenAsync(GetActualItem().FullFilePath);

        public virtual Task OpenReadOnlyAsync() => OpenFileHelper.Current.OpenReadOnlyAsync(GetActualItem().FullFilePath);

        /// <summary>Opens through the given worker (LorneLor's DMFFileContextMenuWorker, as DMFPipe passes it), by URL.</summary>
        public Task OpenAsync(object contextMenuWorker) => ((dynamic)contextMenuWorker).File_Open(GetActualItem().FullFilePath);

        public Task OpenReadOnlyAsync(object contextMenuWorker) => ((dynamic)contextMenuWorker).File_OpenReadOnly(GetActualItem().FullFilePath);

        protected void OnPropertyChanged(string propertyName) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

        public override string ToString() => FileName ?? Title ?? base.ToString();
    }
}
