// Stand-in for Microsoft.SharePoint.Client.Folder (SharePoint CSOM, not served here).
using System;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.SharePoint.Client
{
    public class Folder : ClientObject
    {
        private ListItem _listItemAllFields;

        public Folder(ClientRuntimeContext context) : base(context)
        {
            Folders = new FolderCollection(context, this);
            Files = new FileCollection(context, this);
            Properties = new PropertyValues(context);
        }

        internal List ParentList { get; set; }

        public string Name { get; internal set; }

        /// <summary>The folder that holds this one (null for a list's root folder).</summary>
        public Folder ParentFolder { get; internal set; }

        public string ServerRelativeUrl { get; internal set; }

        public PropertyValues Properties { get; }

        public Guid UniqueId { get; internal set; } = Guid.NewGuid();

        public bool Exists => !Missing;

        public FolderCollection Folders { get; }

        public FileCollection Files { get; }

        public ListItem ListItemAllFields
        {
            get
            {
                if (_listItemAllFields == null && ParentList != null && !Missing)
                {
                    _listItemAllFields = ParentList.AddItem(new ListItemCreationInformation());
                    _listItemAllFields.Folder = this;
                    _listItemAllFields.ContentType = ParentList.ContentTypes.FirstOrDefault(ct => ct.StringId.StartsWith("0x0120")) ?? FolderContentType();
                }
                return _listItemAllFields ?? new ListItem(Context) { Missing = true };
            }
            internal set => _listItemAllFields = value;
        }

        /// <summary>The folder's list item if it has been made.</summary>
        internal ListItem ItemIfMade => _listItemAllFields;

        /// <summary>The list content types offered on the new button, in order (folder types excepted).</summary>
        public IList<ContentTypeId> ContentTypeOrder => ParentList?.ContentTypes.Where(ct => !ct.Hidden && !ct.StringId.StartsWith("0x0120", StringComparison.OrdinalIgnoreCase)).Select(ct => ct.Id).ToList() ?? new List<ContentTypeId>();

        /// <summary>Sets the new-button order; the first content type becomes the list's default.</summary>
        public IList<ContentTypeId> UniqueContentTypeOrder
        {
            get => ContentTypeOrder;
            set
            {
                List<ContentType> ordered = value.Select(id => ParentList.ContentTypes.FirstOrDefault(ct => ct.StringId == id.StringValue)).Where(ct => ct != null).ToList();
                ordered.AddRange(ParentList.ContentTypes.Except(ordered).ToList());
                ParentList.ContentTypes.Items.Clear();
                ParentList.ContentTypes.Items.AddRange(ordered);
            }
        }

        private ContentType FolderContentType() => new ContentType(Context) { Name = "Folder", Id = new ContentTypeId("0x0120") };

        public void Update()
        {
        }

        /// <summary>Moves (or renames) the folder with all it holds to the server-relative URL.</summary>
        public void MoveTo(string newUrl)
        {
            newUrl = newUrl.TrimEnd('/');
            string name = newUrl.Substring(newUrl.LastIndexOf('/') + 1);
            Folder target = Missing ? null : InMemoryFarm.SiteOf(Context)?.FolderAt(newUrl.Substring(0, newUrl.LastIndexOf('/')));
            if (target == null || target.Folders.Any(f => f != this && f.Name.Equals(name, StringComparison.OrdinalIgnoreCase)))
            {
                InMemoryFarm.Fail(target == null ? "File Not Found." : $"A file or folder with the name {newUrl} already exists.", "System.IO.IOException");
                return;
            }
            RemoveFromParent();
            Name = name;
            ParentFolder = target;
            target.Folders.AddItem(this);
            Relocate(newUrl);
        }

        public void MoveToUsingPath(ResourcePath newPath) => MoveTo(newPath.DecodedUrl);

        private void Relocate(string url)
        {
            ServerRelativeUrl = url;
            foreach (File file in Files)
            {
                file.ServerRelativeUrl = url + "/" + file.Name;
            }
            foreach (Folder folder in Folders)
            {
                folder.Relocate(url + "/" + folder.Name);
            }
        }

        public void DeleteObject()
        {
            RemoveFromParent();
        }

        internal IEnumerable<Folder> AllFolders()
        {
            yield return this;
            foreach (Folder folder in Folders.SelectMany(f => f.AllFolders()))
            {
                yield return folder;
            }
        }
    }
}
