using System.Collections.Generic;
using RallaVik.DMF.Extensibility;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>The "Content Types" node of a library with metadata navigation.</summary>
    public class ContentTypeGroupVM : TreeItemVM
    {
        public ContentTypeGroupVM()
        {
        }

        public ContentTypeGroupVM(IEnumerable<miveRenContentType> contentTypes, ListVM parent) : base(parent)
        {
            Parent = parent;
            Name = "Content Types";
            Path = parent?.Path;
            foreach (var contentType in contentTypes)
            {
                Children.Add(new ContentTypeVM(contentType, parent?.List, this));
            }
        }

        public override TreeItemTypes BaseItemType => TreeItemTypes.MetadataNavigationContentTypeGroup;
        public override bool HasChildren => Children.Count > 0;
    }
}
