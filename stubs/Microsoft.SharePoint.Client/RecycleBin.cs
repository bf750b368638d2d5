// Stand-in for the CSOM recycle bin types (SharePoint CSOM, not served here): File.Recycle moves a file of the
// in-memory farm into its site collection's recycle bin (first stage).
using System;

namespace Microsoft.SharePoint.Client
{
    public enum RecycleBinItemState
    {
        None = 0,
        FirstStageRecycleBin = 1,
        SecondStageRecycleBin = 2
    }

    public enum RecycleBinItemType
    {
        None = 0,
        File = 1,
        FileVersion = 2,
        ListItem = 3,
        List = 4,
        Folder = 5,
        FolderWithLists = 6,
        Attachment = 7,
        ListItemVersion = 8,
        CascadeParent = 9,
        Web = 10
    }

    public class RecycleBinItem : ClientObject
    {
        public RecycleBinItem(ClientRuntimeContext context) : base(context)
        {
        }

        public Guid Id { get; internal set; }

        public string Title { get; internal set; }

        public string LeafName { get; internal set; }

        public string DirName { get; internal set; }

        public long Size { get; internal set; }

        public DateTime DeletedDate { get; internal set; }

        public User Author { get; internal set; }

        public User DeletedBy { get; internal set; }

        public RecycleBinItemState ItemState { get; internal set; } = RecycleBinItemState.FirstStageRecycleBin;

        public RecycleBinItemType ItemType { get; internal set; } = RecycleBinItemType.File;
    }

    public class RecycleBinItemCollection : ClientObjectCollection<RecycleBinItem>
    {
        public RecycleBinItemCollection(ClientRuntimeContext context) : base(context)
        {
        }
    }
}
