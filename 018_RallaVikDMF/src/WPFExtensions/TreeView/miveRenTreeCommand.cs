using System;
using System.Windows.Input;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;

namespace RallaVik.DMF.WPFExtensions.Commands
{
    /// <summary>
    /// A built-in tree command: a routed UI command that also says in which modes and on which
    /// node types it applies (IDMFTreeCommand), so it is tracked and checked like plug-in commands.
    /// </summary>
    public class miveRenTreeCommand : RoutedUICommand, IDMFTreeCommand
    {
        public miveRenTreeCommand(string text, string name, Type ownerType, TreeItemTypes supportedItemTypes,
            TreeModes availableInModes = TreeModes.All, BasePermissions requiredPermissions = default)
            : base(text, name, ownerType)
        {
            SupportedItemTypes = supportedItemTypes;
            AvailableInModes = availableInModes;
            RequiredPermissions = requiredPermissions;
        }

        public TreeModes AvailableInModes { get; }

        public TreeItemTypes SupportedItemTypes { get; }

        public BasePermissions RequiredPermissions { get; }

        public bool ExplicitlyDisabled { get; set; }
    }

    /// <summary>A built-in file-list command with the item types and selection it applies to (IDMFItemCommand).</summary>
    public class miveRenItemCommand : RoutedUICommand, IDMFItemCommand
    {
        public miveRenItemCommand(string text, string name, Type ownerType, ItemTypes supportedItemTypes,
            bool supportsMultipleSelection = false, bool requiresItemSelection = true, BasePermissions requiredPermissions = default)
            : base(text, name, ownerType)
        {
            SupportedItemTypes = supportedItemTypes;
            SupportsMultipleSelection = supportsMultipleSelection;
            RequiresItemSelection = requiresItemSelection;
            RequiredPermissions = requiredPermissions;
        }

        public ItemTypes SupportedItemTypes { get; }

        public bool SupportsMultipleSelection { get; }

        public bool RequiresItemSelection { get; }

        public BasePermissions RequiredPermissions { get; }

        public bool ExplicitlyDisabled { get; set; }
    }
}
