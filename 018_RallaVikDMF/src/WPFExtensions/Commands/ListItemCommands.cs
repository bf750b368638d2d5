using System.Windows.Input;

namespace RallaVik.DMF.WPFExtensions.Commands
{
    /// <summary>
    /// Commands on the items of the file list, named by their CommandNames value. RefreshCommand is typed ICommand, as it is run with Execute(parameter).
    /// </summary>
    public static class ListItemCommands
    {
        public static readonly RoutedCommand CopyURLCommand = new RoutedCommand(CommandNames.CopyURLCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand HoldCommand = new RoutedCommand(CommandNames.HoldCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand DeclareRecordCommand = new RoutedCommand(CommandNames.DeclareRecordCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand UnDeclareRecordCommand = new RoutedCommand(CommandNames.UnDeclareRecordCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand OpenCommand = new RoutedCommand(CommandNames.OpenCommand, typeof(ListItemCommands));
        public static readonly ICommand RefreshCommand = new RoutedCommand(CommandNames.RefreshCommand, typeof(ListItemCommands));
        // The file context commands the file list binds (FileList.7.xaml.cs).
        public static readonly RoutedCommand OpenWithCommand = new RoutedCommand(CommandNames.OpenWithCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand OpenReadOnlyCommand = new RoutedCommand(CommandNames.OpenReadOnlyCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand OpenLocationCommand = new RoutedCommand(CommandNames.OpenLocationCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand OpenVersionCommand = new RoutedCommand(CommandNames.OpenVersionCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand ViewPropertiesCommand = new RoutedCommand(CommandNames.ViewPropertiesCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand ViewHistoryCommand = new RoutedCommand(CommandNames.ViewHistoryCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand AuditCommand = new RoutedCommand(CommandNames.AuditCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand ManagePermissionsCommand = new RoutedCommand(CommandNames.ManagePermissionsCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand DownloadCommand = new RoutedCommand(CommandNames.DownloadCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand PrintCommand = new RoutedCommand(CommandNames.PrintCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand SendAsLinkCommand = new RoutedCommand(CommandNames.SendAsLinkCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand SendAsFileCommand = new RoutedCommand(CommandNames.SendAsFileCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand TakeOfflineCommand = new RoutedCommand(CommandNames.TakeOfflineCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand RemoveInRecentFilesCommand = new RoutedCommand(CommandNames.RemoveInRecentFilesCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand PasteCommand = new RoutedCommand(CommandNames.PasteCommand, typeof(ListItemCommands));
        public static readonly RoutedCommand StandardizeCommand = new RoutedCommand(CommandNames.StandardizeCommand, typeof(ListItemCommands));
    }
}
