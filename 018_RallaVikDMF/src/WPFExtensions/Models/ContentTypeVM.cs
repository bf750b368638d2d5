using RallaVik.DMF.Extensibility;
using RallaVik.DMF.SharePointArtifacts;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>One content type of a library with metadata navigation; selecting it filters the library.</summary>
    public class ContentTypeVM : TreeItemVM
    {
        public ContentTypeVM()
        {
        }

        public ContentTypeVM(RallaVik.SharePoint.Types.miveRenContentType contentType, miveRenList list, TreeItemVM parent) : base(parent)
        {
            ContentTypeId = contentType?.Id;
            List = list;
            Parent = parent;
            Name = contentType?.Name ?? string.Empty;
            Description = contentType?.Description;
            Path = list?.FullPathString;
        }

        public string ContentTypeId { get; set; }

        public miveRenList List { get; set; }

        public override TreeItemTypes BaseItemType => TreeItemTypes.MetadataNavigationContentType;
        public override bool SupportsNavigation => true;
        public override bool HasChildren => false;

        public override ItemFilter CreateFilter() => new SPListFilter(this)
        {
            PageSize = DMFUtilities.DMFSettings.Current.FileListReturnRows.Value
        };
    }
}
