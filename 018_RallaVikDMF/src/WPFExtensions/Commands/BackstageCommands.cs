using System.Windows.Input;

namespace RallaVik.DMF.WPFExtensions.Commands
{
    /// <summary>
    /// Commands of the backstage (file menu) pages.
    /// </summary>
    public static class BackstageCommands
    {
        public static readonly RoutedCommand ClearTraceFiles = new RoutedCommand("ClearTraceFiles", typeof(BackstageCommands));
        public static readonly RoutedCommand FeedbackForm = new RoutedCommand("FeedbackForm", typeof(BackstageCommands));
        public static readonly RoutedCommand HelpSupport = new RoutedCommand("HelpSupport", typeof(BackstageCommands));
        public static readonly RoutedCommand ManageOfflineFilesCommand = new RoutedCommand(CommandNames.ManageOfflineFilesCommand, typeof(BackstageCommands));
        public static readonly RoutedCommand Options = new RoutedCommand("Options", typeof(BackstageCommands));
        public static readonly RoutedCommand ViewTraceFiles = new RoutedCommand("ViewTraceFiles", typeof(BackstageCommands));
        public static readonly RoutedCommand WhatsNew = new RoutedCommand("WhatsNew", typeof(BackstageCommands));
    }
}
