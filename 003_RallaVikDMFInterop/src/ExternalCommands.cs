using System;
using System.Collections.Generic;
using System.Windows.Controls;
using System.Windows.Input;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.Interop.Types;

namespace RallaVik.DMF.Interop
{
    /// <summary>
    /// A tree command made through the COM path (CustomTreeCommand): a routed UI command with the modes, node types and
    /// permissions it needs, which also serves as its own plain definition.
    /// </summary>
    public class ExternalTreeCommand : RoutedUICommand, IExternalTreeCommand
    {
        public ExternalTreeCommand()
        {
        }

        public ExternalTreeCommand(string text, string name, Type ownerType, SPBasePermissions requiredPermissions,
            TreeMode availableInModes, TreeItemTypes supportedItemTypes)
            : base(text, name, ownerType)
        {
            RequiredPermissions = (BasePermissions)(ulong)requiredPermissions;
            AvailableInModes = (TreeModes)(int)availableInModes;
            SupportedItemTypes = supportedItemTypes;
        }

        public TreeModes AvailableInModes { get; }
        public TreeItemTypes SupportedItemTypes { get; }
        public BasePermissions RequiredPermissions { get; }
        public bool ExplicitlyDisabled { get; set; }

        IExternalTreeCommand IExternalTreeCommandDefinition.Command => this;
        ExecutedRoutedEventHandler IExternalTreeCommandDefinition.CommandExecuted => null;
        CanExecuteRoutedEventHandler IExternalTreeCommandDefinition.CommandCanExecute => null;
        string IExternalTreeCommandDefinition.InsertBefore => string.Empty;
        string IExternalTreeCommandDefinition.InsertAt => string.Empty;
        InsertPosition IExternalTreeCommandDefinition.InsertPosition => InsertPosition.Before;
        Image IExternalTreeCommandDefinition.Icon => null;
        IEnumerable<IExternalTreeCommandDefinition> IExternalTreeCommandDefinition.Children => null;
        string IExternalTreeCommandDefinition.InsertParent => string.Empty;
    }

    /// <summary>
    /// Where and how the tree shows an ExternalTreeCommand: its routed handlers, place in the context menu, icon and children.
    /// </summary>
    public class ExternalTreeCommandDefinition : IExternalTreeCommandDefinition
    {
        public ExternalTreeCommandDefinition()
        {
        }

        public ExternalTreeCommandDefinition(ExternalTreeCommand command, ExecutedRoutedEventHandler commandExecuted,
            CanExecuteRoutedEventHandler commandCanExecute, string insertBefore, Image icon, List<ExternalTreeCommandDefinition> children)
        {
            Command = command;
            CommandExecuted = commandExecuted;
            CommandCanExecute = commandCanExecute;
            InsertBefore = insertBefore;
            Icon = icon;
            Children = children;
        }

        public ExternalTreeCommandDefinition(ExternalTreeCommand command, ExecutedRoutedEventHandler commandExecuted,
            CanExecuteRoutedEventHandler commandCanExecute, string insertAt, InsertPosition insertPosition, Image icon,
            List<ExternalTreeCommandDefinition> children, string insertParent)
        {
            Command = command;
            CommandExecuted = commandExecuted;
            CommandCanExecute = commandCanExecute;
            InsertAt = insertAt;
            InsertPosition = insertPosition;
            Icon = icon;
            Children = children;
            InsertParent = insertParent;
        }

        public IExternalTreeCommand Command { get; }
        public ExecutedRoutedEventHandler CommandExecuted { get; }
        public CanExecuteRoutedEventHandler CommandCanExecute { get; }
        public string InsertBefore { get; } = string.Empty;
        public string InsertAt { get; } = string.Empty;
        public InsertPosition InsertPosition { get; }
        public Image Icon { get; }
        public IEnumerable<IExternalTreeCommandDefinition> Children { get; }
        public string InsertParent { get; } = string.Empty;
    }

    /// <summary>
    /// A file-list command made through the COM path (CustomCommand): a routed UI command with the item types, selection
    /// and permissions it needs, which also serves as its own plain definition.
    /// </summary>
    public class ExternalItemCommand : RoutedUICommand, IExternalItemCommand
    {
        public ExternalItemCommand()
        {
        }

        public ExternalItemCommand(string text, string name, Type ownerType, SPBasePermissions requiredPermissions,
            bool supportsMultipleSelection, ItemTypes supportedItemTypes)
            : base(text, name, ownerType)
        {
            RequiredPermissions = (BasePermissions)(ulong)requiredPermissions;
            SupportsMultipleSelection = supportsMultipleSelection;
            SupportedItemTypes = supportedItemTypes;
        }

        public bool SupportsMultipleSelection { get; }
        public bool RequiresItemSelection => true;
        public ItemTypes SupportedItemTypes { get; }
        public BasePermissions RequiredPermissions { get; }
        public bool ExplicitlyDisabled { get; set; }

        IExternalItemCommand IExternalItemCommandDefinition.Command => this;
        ExecutedRoutedEventHandler IExternalItemCommandDefinition.CommandExecuted => null;
        CanExecuteRoutedEventHandler IExternalItemCommandDefinition.CommandCanExecute => null;
        string IExternalItemCommandDefinition.InsertBefore => string.Empty;
        string IExternalItemCommandDefinition.InsertAt => string.Empty;
        InsertPosition IExternalItemCommandDefinition.InsertPosition => InsertPosition.Before;
        Image IExternalItemCommandDefinition.Icon => null;
        IEnumerable<IExternalItemCommandDefinition> IExternalItemCommandDefinition.Children => null;
        string IExternalItemCommandDefinition.InsertParent => string.Empty;
    }

    /// <summary>
    /// Where and how the file list shows an ExternalItemCommand: its routed handlers, place in the menu, icon and children.
    /// </summary>
    public class ExternalItemCommandDefinition : IExternalItemCommandDefinition
    {
        public ExternalItemCommandDefinition()
        {
        }

        public ExternalItemCommandDefinition(ExternalItemCommand command, ExecutedRoutedEventHandler commandExecuted,
            CanExecuteRoutedEventHandler commandCanExecute, string insertBefore, Image icon, List<ExternalItemCommandDefinition> children = null)
        {
            Command = command;
            CommandExecuted = commandExecuted;
            CommandCanExecute = commandCanExecute;
            InsertBefore = insertBefore;
            Icon = icon;
            Children = children;
        }

        public ExternalItemCommandDefinition(ExternalItemCommand command, ExecutedRoutedEventHandler commandExecuted,
            CanExecuteRoutedEventHandler commandCanExecute, string insertAt, InsertPosition insertPosition, Image icon,
            List<ExternalItemCommandDefinition> children, string insertParent)
        {
            Command = command;
            CommandExecuted = commandExecuted;
            CommandCanExecute = commandCanExecute;
            InsertAt = insertAt;
            InsertPosition = insertPosition;
            Icon = icon;
            Children = children;
            InsertParent = insertParent;
        }

        public IExternalItemCommand Command { get; }
        public ExecutedRoutedEventHandler CommandExecuted { get; }
        public CanExecuteRoutedEventHandler CommandCanExecute { get; }
        public string InsertBefore { get; } = string.Empty;
        public string InsertAt { get; } = string.Empty;
        public InsertPosition InsertPosition { get; }
        public Image Icon { get; }
        public IEnumerable<IExternalItemCommandDefinition> Children { get; }
        public string InsertParent { get; } = string.Empty;
    }
}
