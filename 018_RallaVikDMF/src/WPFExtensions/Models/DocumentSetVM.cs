using RallaVik.DMF.Extensibility;
using RallaVik.DMF.SharePointArtifacts;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>A folder of the document-set content type.</summary>
    public class DocumentSetVM : FolderVM
    {
        public DocumentSetVM()
        {
        }

        public DocumentSetVM(miveRenFolder folder) : base(folder)
        {
        }

        public DocumentSetVM(miveRenFolder folder, TreeItemVM parent) : base(folder, parent)
        {
        }

        public override TreeItemTypes BaseItemType => TreeItemTypes.DocumentSet;

        public override object Clone()
        {
            var clone = new DocumentSetVM(Folder, this);
            this.ReflectionCopyProperties(clone);
            return clone;
        }
    }
}
