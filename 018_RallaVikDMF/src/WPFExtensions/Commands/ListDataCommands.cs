using System.Windows.Input;

namespace RallaVik.DMF.WPFExtensions.Commands
{
    /// <summary>
    /// Filtering and paging of lists and previews.
    /// </summary>
    public static class ListDataCommands
    {
        public static readonly RoutedCommand Filter = new RoutedCommand("Filter", typeof(ListDataCommands));
        public static readonly RoutedCommand ClearFilter = new RoutedCommand("ClearFilter", typeof(ListDataCommands));
        public static readonly RoutedCommand MoveNext = new RoutedCommand("MoveNext", typeof(ListDataCommands));
        public static readonly RoutedCommand MovePrevious = new RoutedCommand("MovePrevious", typeof(ListDataCommands));
    }
}
