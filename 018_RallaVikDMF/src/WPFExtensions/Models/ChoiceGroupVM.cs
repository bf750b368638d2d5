using System;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.SharePointArtifacts;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>Metadata-navigation choice field of a library; its children are the choice values.</summary>
    public class ChoiceGroupVM : TreeItemVM
    {
        public ChoiceGroupVM()
        {
        }

        public ChoiceGroupVM(miveRenChoice choice, ListVM parent) : base(parent)
        {
            Choice = choice;
            Parent = parent;
            Name = choice?.Name ?? string.Empty;
            ID = choice?.FieldID ?? Guid.Empty;
            Path = parent?.Path;
            foreach (var value in choice?.Choices ?? new System.Collections.Generic.List<string>())
            {
                Children.Add(new ChoiceVM(choice, value, parent?.List, this));
            }
        }

        public miveRenChoice Choice { get; set; }

        public override TreeItemTypes BaseItemType => TreeItemTypes.MetadataNavigationChoiceGroup;
        public override bool HasChildren => Choice?.Choices?.Count > 0;
    }
}
