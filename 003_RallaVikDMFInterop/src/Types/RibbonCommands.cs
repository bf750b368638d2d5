/*
 * Ribbon modes with implicit values 0 to 3 in declaration order. Reordering the members changes
 * these values.
 */
namespace RallaVik.DMF.Interop.Types
{
    public enum RibbonCommands
    {
        BrowseMode,
        FavoritesMode,
        RecentMode,
        SearchMode
    }
}
