using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Xml;

namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    /// COM-facing wrapper over an item of the file list (RallaVik.DMF.Types.FileListItem).
    /// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(IFileListItem))]
    public class FileListItem : ProxyObject, IFileListItem
    {
        public FileListItem() : base(null)
        { }

        internal DMF.Types.FileListItem Object => Unwrap<DMF.Types.FileListItem>();

        #region IFileListItem Members

        public bool CanAdd => Object.CanAdd;
        public bool CanDelete => Object.CanDelete;
        public bool CanDeleteVersions => Object.CanDeleteVersions;
        public bool CanEdit => Object.CanEdit;
        public bool CanRead => Object.CanRead;
        public bool CanRename => Object.CanRename;
        public string CheckedOutStatus => Object.CheckedOutStatus;
        public bool CheckedOutToMe => Object.CheckedOutToMe;
        public string ContainerPath => Object.ContainerPath;
        public List<string> DetailedVersionDescriptions => Object.DetailedVersionDescriptions;
        public string FileName => Object.FileName;
        public string FullFilePath => Object.FullFilePath;
        public bool HasVersions => Object.HasVersions;
        public string IconOverlay => Object.GetIconOverlay();
        public XmlElement ItemXML => Object.ItemXML;
        public string Modified => Object.Modified;
        public bool NoLongerExists => Object.NoLongerExists;
        public bool HighlightCheckedOutStatus => Object.HighlightCheckedOutStatus;
        public bool HighlightOnHoldStatus => Object.HighlightOnHoldStatus;
        public bool HighlightDeclaredAsRecordStatus => Object.HighlightDeclaredAsRecordStatus;
        public bool IsDummyFileListItem => Object.IsDummyFileListItem;
        public bool IsThumbnailItem => Object.IsThumbnailItem;
        // The item model keeps no check-out override or status backgrounds: these read as not set.
        public bool OverrideCheckout => false;
        public string RootServerURL => Object.RootServerURL;
        public string SitePath => Object.SitePath;
        public string Title => Object.Title;
        public string UniqueID => Object.UniqueID;
        public string ItemID => Object.ItemID;
        public ListItemType Type => (ListItemType)Object.BaseItemType;
        public string BackgroundCheckedOutFile => string.Empty;
        public string BackgroundFileOnHold => string.Empty;
        public string BackgroundDeclaredAsRecordFile => string.Empty;
        public string ListID => Object.ListID;

        #endregion
    }
}
