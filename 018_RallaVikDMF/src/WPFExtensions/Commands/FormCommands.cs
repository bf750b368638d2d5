using System.Windows.Input;

namespace RallaVik.DMF.WPFExtensions.Commands
{
    /// <summary>
    /// Buttons of the dialogs.
    /// </summary>
    public static class FormCommands
    {
        public static readonly RoutedCommand OK = new RoutedCommand("OK", typeof(FormCommands));
        public static readonly RoutedCommand Cancel = new RoutedCommand("Cancel", typeof(FormCommands));
        public static readonly RoutedCommand Search = new RoutedCommand("Search", typeof(FormCommands));
        public static readonly RoutedCommand ShowLocation = new RoutedCommand("ShowLocation", typeof(FormCommands));
    }
}
