/*
 * Names the commands that the navigation tree handles. Values run from 0 to 32 in declaration
 * order.
 */
namespace RallaVik.DMF.Interop.Types
{
    public enum TreeCommands
    {
        AddToFavorites,
        AdvancedBrowserSearch,
        CollapseAll,
        ConnectSPWorkSpace,
        CreateDocumentSet,
        CreateFavouriteGroup,
        CreateFolder,
        CreateLibrary,
        Delete,
        DeleteFavouriteGroup,
        FilterFolders,
        FilterSiteCollections,
        FilterSiteCollectionsByFavs,
        FilterSitesAndLibraries,
        MoveFavourite,
        MoveFavouriteGroup,
        NavigateToUrl,
        Open,
        Properties,
        RecycleBin,
        Refresh,
        RemoveAllFavouritesForServer,
        RemoveFavourite,
        RenameFavourite,
        RenameFavouriteGroup,
        ResetTree,
        SearchSiteTree,
        SearchThisSite,
        ShowSearchMask,
        TaskAllOffline,
        /// <summary>
        /// ClearFilter, HighlightUrl and the member after them follow the alphabetical run, at 30,
        /// 31 and 32. Inserting any member above them would renumber them.
        /// </summary>
        ClearFilter,
        HighlightUrl,
        xCmdInvokeNewDocLibFromTemplates
    }
}
