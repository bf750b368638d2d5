using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Threading.Tasks;
using System.Xml.Linq;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceTypes.Rest.Search;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Search;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.SharePoint.Types;
using RestListItem = RallaVik.DMF.ServiceTypes.Rest.ListItem;

namespace RallaVik.DMF.Types
{
    /// <summary>
    /// A folder or document set row of a library.
    /// </summary>
    [DataContract]
    public class SPFolderItem : SPFileItem
    {
        public SPFolderItem()
        {
            IsFolder = true;
        }

        public SPFolderItem(miveRenLiteList list, RestListItem listItem, ObservableDictionary<string, FileItemField> viewFieldsMapping, SPLiteUser currentUser)
            : base(list, listItem, viewFieldsMapping, currentUser)
        {
            IsFolder = true;
            BaseItemType = ItemTypes.Folder;
        }
    }

    /// <summary>
    /// A row of a plain (non-library) list, e.g. the generic list template 100.
    /// </summary>
    [DataContract]
    public class SPListItem : SPFileItem
    {
        public SPListItem(miveRenLiteList list, RestListItem listItem, ObservableDictionary<string, FileItemField> viewFieldsMapping, SPLiteUser currentUser)
            : base(list, listItem, viewFieldsMapping, currentUser)
        {
        }

        /// <summary>
        /// "0x7fffffffffffffff" (the PermMask column, hex) to the permission flags; null or unreadable gives none.
        /// </summary>
        public static SPBasePermissions PermMaskToSpBasePermissions(string permMask)
        {
            if (string.IsNullOrWhiteSpace(permMask)) return 0;
            var hex = permMask.Trim();
            if (hex.StartsWith("0x", StringComparison.OrdinalIgnoreCase)) hex = hex.Substring(2);
            return ulong.TryParse(hex, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out var mask) ? (SPBasePermissions)mask : 0;
        }
    }

    /// <summary>
    /// A light item (recent, search result, shared) standing for a library item; the full item is loaded on demand.
    /// </summary>
    [DataContract]
    public class SlimListItem : SPFileItem
    {
        [DataMember] public FileListItem ActualItem { get; set; }

        public override FileListItem GetActualItem() => ActualItem ?? this;

        /// <summary>
        /// Loads the item behind this one (by its path and list) when it is not there yet.
        /// </summary>
        public async Task<FileListItem> GetActualItemAsync()
        {
            if (ActualItem == null && !string.IsNullOrEmpty(FullFilePath))
            {
                ActualItem = await Task.Run(() => Guid.TryParse(ListID, out var listId)
                    ? CreateFromFilePath(FullFilePath, SitePath, listId)
                    : CreateFileFromUrl(FullFilePath));
                NoLongerExists = ActualItem == null;
            }

            return ActualItem;
        }
    }

    /// <summary>
    /// An entry of the recent files: the file plus how and when it was last used.
    /// </summary>
    [DataContract]
    public class RecentFileItem : SlimListItem
    {
        [DataMember] public AccessTypes AccessType { get; set; }
        [DataMember] public DateTime LastAccessed { get; set; }
        [DataMember] public bool NeedsUpdate { get; set; }
        [DataMember] public Dictionary<string, FileItemField> RecentFields { get; set; } = new Dictionary<string, FileItemField>();

        public RecentFileItem(FileListItem item, AccessTypes accessType) : this(item, accessType, DateTime.Now)
        {
        }

        public RecentFileItem(FileListItem item, AccessTypes accessType, DateTime? lastAccessed)
        {
            var actual = item?.GetActualItem();
            ActualItem = actual;
            AccessType = accessType;
            LastAccessed = lastAccessed ?? DateTime.Now;
            BaseItemType = ItemTypes.Recent;
            if (actual != null)
            {
                FullFilePath = actual.FullFilePath;
                FileName = actual.FileName;
                Title = actual.Title;
                SitePath = actual.SitePath;
                ListID = actual.ListID;
                UniqueID = actual.UniqueID;
                ItemID = actual.ItemID;
                WebAppURL = actual.WebAppURL;
                RootServerURL = actual.RootServerURL;
                ContainerPath = actual.ContainerPath;
                ServerLCID = actual.ServerLCID;
            }

            SetRecentFields();
        }

        /// <summary>
        /// A file known only by its URL (e.g. opened from a browser or an Office application).
        /// </summary>
        public RecentFileItem(string path, AccessTypes accessType, string webUrl, string listId) : this(path, accessType, webUrl, listId, DateTime.Now)
        {
        }

        public RecentFileItem(string path, AccessTypes accessType, string webUrl, string listId, DateTime lastAccessed)
        {
            FullFilePath = path;
            FileName = Uri.UnescapeDataString(Path.GetFileName(path ?? string.Empty));
            Title = FileName;
            SitePath = webUrl;
            ListID = listId;
            ContainerPath = path?.Substring(0, Math.Max(path.LastIndexOf('/'), 0));
            if (Uri.TryCreate(path, UriKind.Absolute, out var uri))
                WebAppURL = RootServerURL = uri.GetLeftPart(UriPartial.Authority);
            AccessType = accessType;
            LastAccessed = lastAccessed;
            BaseItemType = ItemTypes.Recent;
            SetRecentFields();
        }

        private void SetRecentFields()
        {
            RecentFields["Name"] = new FileItemField("Name", "Name", FileName, "Text");
            RecentFields["Location"] = new FileItemField("Location", "Location", ContainerPath, "Text");
            RecentFields["Last Used"] = new FileItemField("Last Used", "Last Used", LastAccessed.ToString(CultureInfo.CurrentCulture), "DateTime");
            RecentFields["Access"] = new FileItemField("Access", "Access", AccessType.ToString(), "Text");
        }

        /// <summary>
        /// Loads the file behind the entry if it is not loaded.
        /// </summary>
        public new void EnsureItem()
        {
            if (ActualItem is SPFileItem file) file.EnsureItem();
            else GetActualItemAsync().GetAwaiter().GetResult();
        }
    }

    /// <summary>
    /// A file shared with the user (OneDrive "shared with me").
    /// </summary>
    [DataContract]
    public class SharedListItem : SlimListItem
    {
        [DataMember] public string SharedBy { get; set; }
        [DataMember] public string DateShared { get; set; }
        [DataMember] public string LastModifiedBy { get; set; }
        [DataMember] public string LastModifiedTime { get; set; }
        [DataMember] public string LastModifiedDateTime { get; set; }
        [DataMember] public bool IsDocument { get; set; }

        public SharedListItem()
        {
            BaseItemType = ItemTypes.Shared;
        }

        /// <summary>
        /// Fills the columns of the shared view from the properties; call once they are set.
        /// </summary>
        public void PopulateFields()
        {
            Title = FileName;
            ContainerPath = FullFilePath?.Substring(0, Math.Max(FullFilePath.LastIndexOf('/'), 0));
            Modified = LastModifiedDateTime;
            Fields["FileLeafRef"] = new FileItemField("FileLeafRef", "Name", FileName, "Text");
            Fields["SharedBy"] = new FileItemField("SharedBy", "Shared by", SharedBy, "Text");
            Fields["DateShared"] = new FileItemField("DateShared", "Date shared", DateShared, "DateTime");
            Fields["Editor"] = new FileItemField("Editor", "Modified by", LastModifiedBy, "Text");
            Fields["Modified"] = new FileItemField("Modified", "Modified", LastModifiedDateTime, "DateTime");
        }

        public override Task OpenAsync() => OpenFileHelper.Current.OpenSharedItemAsync(FullFilePath);

        public override Task OpenReadOnlyAsync() => OpenFileHelper.Current.OpenSharedItemReadOnlyAsync(FullFilePath);
    }

    /// <summary>
    /// A hit of a SharePoint search: its selected managed properties become the fields.
    /// </summary>
    [DataContract]
    public class SPSearchResultItem : SlimListItem
    {
        public SPSearchResultItem(Row row, SerializableDictionary<string, SearchSelectField> selectedFields, string webAppUrl, int cultureLcid)
            : this(row.Cells.results.GroupBy(c => c.Key).ToDictionary(g => g.Key, g => g.First().Value, StringComparer.OrdinalIgnoreCase), selectedFields, webAppUrl, cultureLcid)
        {
        }

        public SPSearchResultItem(XElement result, SerializableDictionary<string, SearchSelectField> selectedFields, string webAppUrl, int cultureLcid)
            : this(result.Elements().GroupBy(e => e.Name.LocalName).ToDictionary(g => g.Key, g => g.First().Value, StringComparer.OrdinalIgnoreCase), selectedFields, webAppUrl, cultureLcid)
        {
        }

        private SPSearchResultItem(Dictionary<string, string> values, SerializableDictionary<string, SearchSelectField> selectedFields, string webAppUrl, int cultureLcid)
        {
            string Get(string name) => values.TryGetValue(name, out var value) ? value : null;

            BaseItemType = ItemTypes.Search;
            FullFilePath = Get("Path");
            FileName = Get("FileName") ?? Uri.UnescapeDataString(Path.GetFileName(FullFilePath ?? string.Empty));
            Title = Get("Title") ?? FileName;
            SitePath = Get("SPWebUrl") ?? Get("SpWebUrl") ?? Get("SPSiteUrl");
            ContainerPath = Get("ParentLink") ?? FullFilePath?.Substring(0, Math.Max(FullFilePath.LastIndexOf('/'), 0));
            ListID = Get("ListId");
            UniqueID = Get("UniqueId")?.Trim('{', '}');
            ItemID = Get("ListItemID");
            ContentTypeId = Get("ContentTypeId");
            Modified = Get("LastModifiedTime") ?? Get("Write");
            WebAppURL = RootServerURL = webAppUrl;
            ServerLCID = cultureLcid;
            IsFolder = ContentTypeId?.StartsWith("0x0120", StringComparison.OrdinalIgnoreCase) == true;
            IsDocSet = ContentTypeId?.StartsWith("0x0120D520", StringComparison.OrdinalIgnoreCase) == true;

            foreach (var selected in selectedFields ?? new SerializableDictionary<string, SearchSelectField>())
            {
                var field = selected.Value;
                Fields[selected.Key] = new FileItemField(field.Name, field.DisplayName, Get(field.Name) ?? string.Empty, field.Type)
                {
                    LCID = cultureLcid,
                    Hidden = field.Hidden
                };
            }
        }
    }

    /// <summary>
    /// An entry of a site's recycle bin, from the attributes of the recycle bin XML.
    /// </summary>
    [DataContract]
    public class RecycledFileItem : FileListItem
    {
        [DataMember] public string DeletedBy { get; set; }
        [DataMember] public string Deleted { get; set; }
        [DataMember] public RecycleBinItemState ItemState { get; set; }
        [DataMember] public string ItemType { get; set; }

        public RecycledFileItem(Dictionary<string, string> values, int lcid)
        {
            string Get(string name) => values.TryGetValue(name, out var value) ? value : string.Empty;

            BaseItemType = ItemTypes.Recycle;
            UniqueID = ItemID = Get("id");
            FileName = Get("leafname");
            Title = string.IsNullOrEmpty(Get("title")) ? FileName : Get("title");
            ContainerPath = Get("dirname");
            FullFilePath = ContainerPath.TrimEnd('/') + "/" + FileName;
            DeletedBy = Get("deletedbyname");
            Deleted = Get("deleteddate");
            ItemType = Get("itemtype");
            ItemState = Get("itemstate") == "2" ? RecycleBinItemState.SecondStageRecycleBin : RecycleBinItemState.FirstStageRecycleBin;
            ServerLCID = lcid;
            foreach (var pair in values)
                Fields[pair.Key] = new FileItemField(pair.Key, pair.Key, pair.Value, "Text") { LCID = lcid };
            Fields["Deleted"] = new FileItemField("Deleted", "Deleted", Deleted, "DateTime") { LCID = lcid };
        }
    }

    /// <summary>
    /// A placeholder row (e.g. the header row of a group) carrying only the view's columns.
    /// </summary>
    [DataContract]
    public class DummyFileListItem : FileListItem
    {
        public DummyFileListItem(ObservableDictionary<string, FileItemField> fieldNameMappings)
        {
            foreach (var mapping in fieldNameMappings)
                Fields[mapping.Key] = mapping.Value.Clone();
        }
    }

    /// <summary>
    /// A SharePoint location (site, library or folder) shown as a row, e.g. in the Outlook views.
    /// </summary>
    [DataContract]
    public class SPLocationItem : FileListItem
    {
    }

    /// <summary>
    /// A file of the local file system.
    /// </summary>
    [DataContract]
    public class LocalFileItem : FileListItem
    {
        public override Task OpenAsync() => Task.Run(() => System.Diagnostics.Process.Start(FullFilePath));

        public override Task OpenReadOnlyAsync() => OpenAsync();
    }

    /// <summary>
    /// A folder of the local file system.
    /// </summary>
    [DataContract]
    public class LocalFolderItem : LocalFileItem
    {
        public override string GetBaseIconName() => "FOLDER";
    }

    /// <summary>
    /// A hit of a file-system (Windows) search.
    /// </summary>
    [DataContract]
    public class FileSystemSearchResultItem : LocalFileItem
    {
        public FileSystemSearchResultItem()
        {
            BaseItemType = ItemTypes.SearchFileSystem;
        }
    }

    /// <summary>
    /// An item with its list as read by the service (the REST list carries the field data).
    /// </summary>
    [DataContract]
    public class ItemWithList
    {
        [DataMember] public SPFileItem Item { get; set; }
        [DataMember] public RallaVik.SharePoint.Types.miveRenList List { get; set; }
        [DataMember] public ServiceTypes.Rest.List ListFieldData { get; set; }

        public ItemWithList(SPFileItem item, RallaVik.SharePoint.Types.miveRenList list, ServiceTypes.Rest.List listFieldData)
        {
            Item = item;
            List = list;
            ListFieldData = listFieldData;
        }
    }

    /// <summary>
    /// The signed-in user of a site.
    /// </summary>
    [DataContract]
    public class SPLiteUser
    {
        [DataMember] public string Title { get; set; }
        [DataMember] public string LoginName { get; set; }
        [DataMember] public string Id { get; set; }
        [DataMember] public string Email { get; set; }
        [DataMember] public string UPN { get; set; }

        public SPLiteUser(string title, string loginName, string id)
        {
            Title = title;
            LoginName = loginName;
            Id = id;
        }
    }
}

namespace RallaVik.DMF.FileOperations
{
    /// <summary>
    /// A file together with one of its versions (e.g. a version to save or attach).
    /// </summary>
    public class FileItemAndVersion
    {
        public Types.FileListItem FileItem { get; }
        public string Version { get; }

        public FileItemAndVersion(Types.FileListItem fileItem, string version)
        {
            FileItem = fileItem;
            Version = version;
        }
    }
}
