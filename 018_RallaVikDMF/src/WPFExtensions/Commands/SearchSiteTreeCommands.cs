using System.Windows.Input;

namespace RallaVik.DMF.WPFExtensions.Commands
{
    /// <summary>
    /// Commands of the site-tree search dialog.
    /// </summary>
    public static class SearchSiteTreeCommands
    {
        public static readonly RoutedCommand AddToFavouritesCommand = new RoutedCommand("AddToFavourites", typeof(SearchSiteTreeCommands));
    }
}
