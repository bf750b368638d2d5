using System;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.SharePointArtifacts;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>One value of a metadata-navigation choice field; selecting it filters the library.</summary>
    public class ChoiceVM : TreeItemVM
    {
        public ChoiceVM()
        {
        }

        public ChoiceVM(miveRenChoice choice, string value, miveRenList list, TreeItemVM parent) : base(parent)
        {
            Choice = choice;
            Value = value;
            List = list;
            Parent = parent;
            Name = value ?? string.Empty;
            ID = choice?.FieldID ?? Guid.Empty;
            Path = list?.FullPathString;
        }

        public miveRenChoice Choice { get; set; }

        public string Value { get; set; }

        public miveRenList List { get; set; }

        public override TreeItemTypes BaseItemType => TreeItemTypes.MetadataNavigationChoice;
        public override bool SupportsNavigation => true;
        public override bool HasChildren => false;

        public override ItemFilter CreateFilter() => new SPListFilter(this)
        {
            PageSize = DMFUtilities.DMFSettings.Current.FileListReturnRows.Value
        };
    }
}
