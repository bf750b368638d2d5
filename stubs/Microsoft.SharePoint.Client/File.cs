// Stand-in for Microsoft.SharePoint.Client.File (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class File : ClientObject
    {
        public File(ClientRuntimeContext context) : base(context)
        {
        }

        public string Name { get; internal set; }

        public string ServerRelativeUrl { get; internal set; }

        internal byte[] Content { get; set; }

        public long Length => Content?.LongLength ?? 0;

        internal Folder ParentFolder { get; set; }

        private ListItem _listItemAllFields;

        public CheckOutType CheckOutType { get; internal set; } = CheckOutType.None;

        public int MajorVersion { get; internal set; } = 1;

        public int MinorVersion { get; internal set; }

        /// <summary>The file's list item, made in the library on first use.</summary>
        public ListItem ListItemAllFields
        {
            get
            {
                if (_listItemAllFields == null && ParentFolder?.ParentList != null && !Missing)
                {
                    _listItemAllFields = ParentFolder.ParentList.AddItem(new ListItemCreationInformation());
                    _listItemAllFields.File = this;
                    _listItemAllFields["FileLeafRef"] = Name;
                    _listItemAllFields["FileRef"] = ServerRelativeUrl;
                }
                return _listItemAllFields ?? new ListItem(Context) { Missing = true };
            }
        }

        public ClientResult<System.IO.Stream> OpenBinaryStream() => new ClientResult<System.IO.Stream>(new System.IO.MemoryStream(Content ?? new byte[0], false));

        /// <summary>Makes the current minor version the next major one, approved.</summary>
        public void Publish(string comment)
        {
            MajorVersion++;
            MinorVersion = 0;
            ListItemAllFields["_ModerationStatus"] = (int)ModerationStatus.Approved;
        }

        /// <summary>Takes the published version back to a draft, or withdraws a pending approval.</summary>
        public void UnPublish(string comment)
        {
            MinorVersion = 1;
            ListItemAllFields["_ModerationStatus"] = (int)ModerationStatus.Draft;
        }

        public void DeleteObject()
        {
            RemoveFromParent();
        }
    }
}
