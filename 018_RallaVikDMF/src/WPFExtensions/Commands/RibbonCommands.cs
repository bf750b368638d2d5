using System.Windows.Input;

namespace RallaVik.DMF.WPFExtensions.Commands
{
    /// <summary>
    /// Commands of the ribbon and the mode selector. TogglePreviewCommand is typed ICommand, as it is run with Execute(parameter).
    /// </summary>
    public static class RibbonCommands
    {
        public static readonly RoutedCommand BrowseMode = new RoutedCommand("BrowseMode", typeof(RibbonCommands));
        public static readonly RoutedCommand FavoritesMode = new RoutedCommand("FavoritesMode", typeof(RibbonCommands));
        public static readonly RoutedCommand RecentMode = new RoutedCommand("RecentMode", typeof(RibbonCommands));
        public static readonly RoutedCommand SearchMode = new RoutedCommand("SearchMode", typeof(RibbonCommands));
        public static readonly RoutedCommand SelectSort = new RoutedCommand("SelectSort", typeof(RibbonCommands));
        public static readonly ICommand TogglePreviewCommand = new RoutedCommand("TogglePreview", typeof(RibbonCommands));
    }
}
