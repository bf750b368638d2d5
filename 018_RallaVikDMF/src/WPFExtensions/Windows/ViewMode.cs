namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>
    /// The modes of the mode selector and the file list; ModeSelector also parses the saved mode names into it. The
    /// Outlook add-in (024) names Recents as Recent and has the File and DMF modes as well.
    /// </summary>
    public enum ViewMode
    {
        Browse,
        Favorites,
        Recents,
        Search,
        File,
        DMF,
        Recent = Recents,
        // the Outlook pane's (024) names
        OutlookExplorerMode = Browse,
        FavoritesExplorerMode = Favorites,
        QuickSearchExplorerMode = Search,
        LibraryMode = Search
    }
}
