using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Threading.Tasks;
using System.Xml.Linq;
using DMFUtilities;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.SharePoint.Types;
using RestListItem = RallaVik.DMF.ServiceTypes.Rest.ListItem;

namespace RallaVik.DMF.Types
{
    /// <summary>
    /// A document (or, through SPFolderItem, a folder) of a SharePoint library, built by the local service from a
    /// rendered list row or a REST entry; the view's field mappings give the columns it carries.
    /// </summary>
    [DataContract]
    public class SPFileItem : FileListItem
    {
        private static readonly XNamespace s_d = "http://schemas.microsoft.com/ado/2007/08/dataservices";
        private static readonly XNamespace s_m = "http://schemas.microsoft.com/ado/2007/08/dataservices/metadata";
        private static readonly string[] s_officeExtensions =
            { ".doc", ".docx", ".docm", ".dot", ".dotx", ".dotm", ".xls", ".xlsx", ".xlsm", ".xlsb", ".xlt", ".xltx", ".xltm",
              ".ppt", ".pptx", ".pptm", ".pot", ".potx", ".potm", ".pps", ".ppsx", ".ppsm", ".vsd", ".vsdx", ".mpp" };

        [DataMember] public bool IsFolder { get; set; }
        [DataMember] public bool IsDocSet { get; set; }
        [DataMember] public bool IsOneNoteNotebook { get; set; }
        [DataMember] public string CheckedOutUser { get; set; }
        [DataMember] public string EncodedAbsUrl { get; set; }
        [DataMember] public string ServerRelativeUrl { get; set; }
        [DataMember] public string ServerRelativeFolderUrl { get; set; }

        /// <summary>
        /// All column values of the item as read (internal name → text).
        /// </summary>
        [DataMember] public Dictionary<string, string> Values { get; set; }
        [DataMember] public string ListUrl { get; set; }
        [DataMember] public string ContentTypeId { get; set; }
        [DataMember] public bool HasUniquePermissions { get; set; }
        [DataMember] public bool IsOnHold { get; set; }
        [DataMember] public bool IsInPlaceRecord { get; set; }
        [DataMember] public bool CanHold { get; set; }
        [DataMember] public bool CanDeclare { get; set; }
        [DataMember] public bool CanUnDeclare { get; set; }
        [DataMember] public SPBasePermissions EffectiveBasePermissions { get; set; }
        [DataMember] public string DocumentId { get; set; }
        [DataMember] public List<string> Versions { get; set; } = new List<string>();

        public SPFileItem()
        {
        }

        /// <summary>
        /// From one row of RenderListDataAsStream.
        /// </summary>
        public SPFileItem(miveRenLiteList list, RestListItem listItem, ObservableDictionary<string, FileItemField> viewFieldsMapping, SPLiteUser currentUser)
        {
            var values = listItem.Keys.ToDictionary(k => k, k => Convert.ToString(listItem[k], CultureInfo.InvariantCulture), StringComparer.OrdinalIgnoreCase);
            Populate(list, values, viewFieldsMapping, currentUser);
        }

        /// <summary>
        /// From a REST (atom) entry of the item, the entry of its user-related columns and the expanded user values.
        /// </summary>
        public SPFileItem(miveRenLiteList list, XDocument itemXDocument, XDocument userColumnsXDocument, ObservableDictionary<string, FileItemField> viewFieldsMapping,
            SPLiteUser currentUser, Dictionary<string, object> userFieldsValues)
        {
            var values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (var doc in new[] { itemXDocument, userColumnsXDocument }.Where(d => d != null))
            {
                var properties = doc.Descendants(s_m + "properties").FirstOrDefault();
                if (properties == null) continue;
                foreach (var property in properties.Elements().Where(e => e.Name.Namespace == s_d && !e.HasElements))
                    values[property.Name.LocalName] = property.Value;
            }

            if (userFieldsValues != null)
                foreach (var pair in userFieldsValues)
                    values[pair.Key] = Convert.ToString(pair.Value, CultureInfo.InvariantCulture);

            Populate(list, values, viewFieldsMapping, currentUser);
        }

        public bool IsFile => !IsFolder;
        public bool IsCheckedOut => !string.IsNullOrEmpty(CheckedOutUser);
        public bool IsOfficeDocument => s_officeExtensions.Contains(Path.GetExtension(FileName ?? string.Empty), StringComparer.OrdinalIgnoreCase);
        public Server Server => ServerCollection.Current[WebAppURL];
        public override bool HighlightDeclaredAsRecordStatus => IsInPlaceRecord;
        public override bool HighlightOnHoldStatus => IsOnHold;

        /// <summary>
        /// Fills the item from the field values (internal name → text) of one list item.
        /// </summary>
        protected void Populate(miveRenLiteList list, IDictionary<string, string> values, ObservableDictionary<string, FileItemField> viewFieldsMapping, SPLiteUser currentUser)
        {
            string Get(string name) => values.TryGetValue(name, out var value) ? value : null;

            var fileRef = Get("FileRef") ?? Get("ServerRelativeUrl") ?? string.Empty;
            var siteUri = new Uri(list.WebUrl);
            var authority = siteUri.GetLeftPart(UriPartial.Authority);

            ID = int.TryParse(Get("ID") ?? Get("Id"), out var id) ? id : 0;
            ItemID = ID.ToString(CultureInfo.InvariantCulture);
            UniqueID = (Get("UniqueId") ?? Get("GUID") ?? string.Empty).Trim('{', '}');
            Values = new Dictionary<string, string>(values, StringComparer.OrdinalIgnoreCase);
            ServerRelativeUrl = fileRef;
            ServerRelativeFolderUrl = fileRef.Substring(0, Math.Max(fileRef.LastIndexOf('/'), 0)) + "/";
            FullFilePath = authority + fileRef;
            EncodedAbsUrl = Get("EncodedAbsUrl") ?? Uri.EscapeUriString(FullFilePath);
            FileName = Get("FileLeafRef") ?? Path.GetFileName(fileRef);
            Title = Get("Title") ?? FileName;
            ContainerPath = FullFilePath.Substring(0, Math.Max(FullFilePath.LastIndexOf('/'), 0));
            SitePath = list.WebUrl;
            RootServerURL = authority;
            WebAppURL = authority;
            ListID = list.ID.ToString();
            ListUrl = list.FullPathString;
            ParentListName = list.DisplayText;
            Modified = Get("Modified");
            ContentTypeId = Get("ContentTypeId") ?? string.Empty;
            IsFolder = Get("FSObjType") == "1";
            IsDocSet = ContentTypeId.StartsWith("0x0120D520", StringComparison.OrdinalIgnoreCase);
            IsOneNoteNotebook = string.Equals(Get("HTML_x0020_File_x0020_Type"), "OneNote.Notebook", StringComparison.OrdinalIgnoreCase);
            IsLink = ContentTypeId.StartsWith("0x01010A", StringComparison.OrdinalIgnoreCase) || FileName.EndsWith(".url", StringComparison.OrdinalIgnoreCase);
            CheckedOutUser = Get("CheckoutUser") ?? string.Empty;
            CheckedOutStatus = CheckedOutUser;
            CheckedOutToMe = IsCheckedOut && currentUser != null && (CheckedOutUser.IndexOf(currentUser.Title ?? "\0", StringComparison.OrdinalIgnoreCase) >= 0
                                                                      || CheckedOutUser.IndexOf(currentUser.LoginName ?? "\0", StringComparison.OrdinalIgnoreCase) >= 0);
            IsInPlaceRecord = !string.IsNullOrEmpty(Get("_vti_ItemDeclaredRecord"));
            IsOnHold = !string.IsNullOrEmpty(Get("_vti_ItemHoldRecordStatus")) && Get("_vti_ItemHoldRecordStatus") != "0";
            HasUniquePermissions = Get("HasUniqueRoleAssignments") == "True" || Get("HasUniqueRoleAssignments") == "1";
            HasVersions = !string.IsNullOrEmpty(Get("_UIVersionString"));
            DocumentId = Get("_dlc_DocId");
            EffectiveBasePermissions = Get("PermMask") != null ? SPListItem.PermMaskToSpBasePermissions(Get("PermMask")) : (SPBasePermissions)list.EffectiveBasePermissionsRaw;
            CanRead = EffectiveBasePermissions.HasFlag(SPBasePermissions.ViewListItems);
            CanAdd = EffectiveBasePermissions.HasFlag(SPBasePermissions.AddListItems);
            CanEdit = EffectiveBasePermissions.HasFlag(SPBasePermissions.EditListItems);
            CanRename = CanEdit;
            CanDelete = EffectiveBasePermissions.HasFlag(SPBasePermissions.DeleteListItems);
            CanDeleteVersions = EffectiveBasePermissions.HasFlag(SPBasePermissions.DeleteVersions);

            foreach (var mapping in viewFieldsMapping ?? new ObservableDictionary<string, FileItemField>())
            {
                var field = mapping.Value.Clone();
                field.Value = Get(mapping.Key) ?? Get(field.InternalName) ?? string.Empty;
                Fields[mapping.Key] = field;
            }
        }

        public override string GetBaseIconName() => IsOneNoteNotebook ? "ONENOTE" : IsDocSet ? "DOCSET" : IsFolder ? "FOLDER" : string.Empty;

        public override string GetIconOverlay()
        {
            if (!string.IsNullOrEmpty(IconOverlay)) return IconOverlay;
            if (IsCheckedOut) return "checkoutoverlay";
            if (IsInPlaceRecord || IsOnHold) return "recordoverlay";
            return HasUniquePermissions ? "uniquepermoverlay" : string.Empty;
        }

        /// <summary>
        /// "Report.docx.url" links to "Report.docx": the icon of the target is shown.
        /// </summary>
        public override string GetLinkItemFilename() => IsLink && FileName != null && FileName.EndsWith(".url", StringComparison.OrdinalIgnoreCase)
            ? Path.GetFileNameWithoutExtension(FileName)
            : FileName;

        /// <summary>
        /// The target of a link item (a .url file or a "Link to a Document"), read by the local service.
        /// </summary>
        public override string GetLinkItemShortcutUrl()
        {
            if (!IsLink || !Guid.TryParse(ListID, out var listId)) return FullFilePath;
            string url = null;
            var isUrlFile = FileName?.EndsWith(".url", StringComparison.OrdinalIgnoreCase) == true;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => url = proxy.GetLinkItemShortcutUrl(SitePath, listId, ID, isUrlFile));
            return string.IsNullOrEmpty(url) ? FullFilePath : url;
        }

        public override bool GenericPermission(IDMFCommand command)
        {
            var actual = GetActualItem();
            if (actual != this) return actual.GenericPermission(command);
            var required = (ulong)command.RequiredPermissions;
            return ((ulong)EffectiveBasePermissions & required) == required;
        }

        public override Task OpenAsync() => OpenFileHelper.Current.OpenAsync(this, false);

        public override Task OpenReadOnlyAsync() => OpenFileHelper.Current.OpenReadOnlyAsync(this);

        /// <summary>The permissions dialog of the file (folder, document set) in its web; true when they were changed.</summary>
        public override bool ManagePermissions() =>
            new RallaVik.DMF.WPFExtensions.EDLS.PermissionsDialog(SitePath, FullFilePath, IsFolder || IsDocSet, Server).ShowDialog() == true;

        /// <summary>The item's properties dialog; returns the DialogResultType name (Ok when saved).</summary>
        public Task<string> ShowPropertiesAsync() => RallaVik.DMF.FileOperations.FilePropertiesHelper.ShowPropertiesAsync(this);

        public static SPFileItem CreateFileFromUrl(string url)
        {
            SPFileItem item = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => item = proxy.CreateFileFromUrl(url));
            return item;
        }

        public static SPFileItem CreateFromFilePath(string url, string webUrl, Guid listId)
        {
            SPFileItem item = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => item = proxy.CreateFromFilePath(url, string.Empty, webUrl, listId));
            return item;
        }

        public static SPFileItem CreateFromFileName(string fileName, string webUrl, string serverRelativeFolderUrl, Guid listId, Server server)
        {
            SPFileItem item = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => item = proxy.CreateFromFileName(listId, fileName, webUrl, serverRelativeFolderUrl, server));
            return item;
        }

        /// <summary>
        /// Reloads the item from SharePoint; an item that is gone is flagged NoLongerExists.
        /// </summary>
        public void Refresh()
        {
            var fresh = Guid.TryParse(ListID, out var listId) ? CreateFromFilePath(FullFilePath, SitePath, listId) : CreateFileFromUrl(FullFilePath);
            if (fresh == null)
            {
                NoLongerExists = true;
                return;
            }

            foreach (var property in typeof(SPFileItem).GetProperties().Where(p => p.CanWrite && p.CanRead && p.IsDefined(typeof(DataMemberAttribute), true)))
                property.SetValue(this, property.GetValue(fresh));
        }

        /// <summary>
        /// Makes sure the full item is loaded (an item built from a path alone has no ID yet).
        /// </summary>
        public void EnsureItem()
        {
            if (ID == 0 || string.IsNullOrEmpty(UniqueID)) Refresh();
        }

        public Task EnsureItemAsync() => Task.Run(EnsureItem);

        /// <summary>
        /// Reads the labels of the file's versions ("1.0", "2.0", ...) into Versions.
        /// </summary>
        public void ReloadVersionLabels()
        {
            IList<string> labels = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => labels = proxy.GetFileVersionLabels(SitePath, FullFilePath));
            Versions = labels?.ToList() ?? new List<string>();
        }

        public void CheckOut()
        {
            new DMFServiceClient(SitePath, Server).CheckOut(FullFilePath, UniqueID, SitePath);
            Refresh();
        }

        public Task CheckOutAsync() => Task.Run(CheckOut);

        public miveRenListItem ToMiveRenListItem()
        {
            var values = new SerializableDictionary<string, string>();
            foreach (var field in Fields.Values.Where(f => !string.IsNullOrEmpty(f.InternalName)))
                values[field.InternalName] = field.Value;
            values["ID"] = ItemID;
            values["UniqueId"] = UniqueID;
            values["FileRef"] = ServerRelativeUrl;
            values["FileLeafRef"] = FileName;
            values["Title"] = Title;
            values["CheckoutUser"] = CheckedOutUser;
            values["ContentTypeId"] = ContentTypeId;
            values["PermMask"] = "0x" + ((ulong)EffectiveBasePermissions).ToString("x");
            return new miveRenListItem(values);
        }
    }
}
