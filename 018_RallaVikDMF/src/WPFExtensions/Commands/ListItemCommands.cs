using System.Windows.Input;

namespace RallaVik.DMF.WPFExtensions.Commands
{
    /// <summary>
    /// Commands on the items of the file list, named by their CommandNames value. RefreshCommand is typed ICommand, as it is run with Execute(parameter).
    /// Those on the list's context menu are item commands (Item).
    /// </summary>
    public static class ListItemCommands
    {
        public static readonly RoutedCommand CopyURLCommand = new RoutedCommand(CommandNames.CopyURLCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand HoldCommand = new RoutedCommand(CommandNames.HoldCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand DeclareRecordCommand = new RoutedCommand(CommandNames.DeclareRecordCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand UnDeclareRecordCommand = new RoutedCommand(CommandNames.UnDeclareRecordCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand OpenCommand = Item(CommandNames.OpenCommand);
        public static readonly ICommand RefreshCommand = new RoutedCommand(CommandNames.RefreshCommand, typeof(ListItemCommands));
        // The file context commands the file list binds (FileList.CommandBindings.cs).
        public static readonly RoutedCommand OpenWithCommand = Item(CommandNames.OpenWithCommand);
        public static readonly RoutedCommand OpenReadOnlyCommand = Item(CommandNames.OpenReadOnlyCommand);
        public static readonly RoutedCommand OpenLocationCommand = Item(CommandNames.OpenLocationCommand);
        public static readonly RoutedCommand OpenVersionCommand = Item(CommandNames.OpenVersionCommand);
        public static readonly RoutedCommand ViewPropertiesCommand = Item(CommandNames.ViewPropertiesCommand);
        public static readonly RoutedCommand ViewHistoryCommand = Item(CommandNames.ViewHistoryCommand);
        public static readonly RoutedCommand AuditCommand = Item(CommandNames.AuditCommand);
        public static readonly RoutedCommand ManagePermissionsCommand = Item(CommandNames.ManagePermissionsCommand);
        public static readonly RoutedCommand DownloadCommand = Item(CommandNames.DownloadCommand);
        public static readonly RoutedCommand PrintCommand = Item(CommandNames.PrintCommand);
        public static readonly RoutedCommand SendAsLinkCommand = Item(CommandNames.SendAsLinkCommand);
        public static readonly RoutedCommand SendAsFileCommand = Item(CommandNames.SendAsFileCommand);
        public static readonly RoutedCommand TakeOfflineCommand = Item(CommandNames.TakeOfflineCommand);
        public static readonly RoutedCommand RemoveInRecentFilesCommand = new RoutedCommand(CommandNames.RemoveInRecentFilesCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand PasteCommand = Item(CommandNames.PasteCommand);
        public static readonly RoutedCommand StandardizeCommand = new RoutedCommand(CommandNames.StandardizeCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand CheckOutCommand = Item(CommandNames.CheckOutCommand);
        public static readonly RoutedCommand CheckInCommand = Item(CommandNames.CheckInCommand);
        public static readonly RoutedCommand DiscardCheckOutCommand = Item(CommandNames.DiscardCheckOutCommand);
        public static readonly RoutedCommand DeleteFileCommand = Item(CommandNames.DeleteFileCommand);
        public static readonly RoutedCommand ComplianceDetailsCommand = Item(CommandNames.ComplianceDetailsCommand);

        /// <summary>
        /// A command of the file list's context menu: an item command (IDMFItemCommand) the list finds by name
        /// (e.g. the double-click looks for Open); the menu gives its header.
        /// </summary>
        private static RoutedCommand Item(string name) =>
            new miveRenItemCommand(string.Empty, name, typeof(ListItemCommands), RallaVik.DMF.Extensibility.ItemTypes.All, true);
    }
}
