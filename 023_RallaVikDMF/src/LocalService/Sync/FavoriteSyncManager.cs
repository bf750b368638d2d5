/*
 * Keeps a favorites tree in step with a JSON favorites file that is held in a local store folder
 * and, when syncing is on, also in a remote folder, and converts between the file's FavoriteItem
 * records and the tree view models. Add, remove and rename each read the current list through the
 * shared s_syncResource, change it, re-sort the top level and write the whole list back. Reading
 * goes the other way: GetSynchronizedFavoritesAsync fetches the list and reconciles it into the
 * cached view-model tree in place, or builds a fresh tree when nothing is cached. s_syncResource
 * is static mutable state that is replaced whenever the remote folder changes, so methods given a
 * remote location call EnsureCorrectRemotePath before touching files. Setup paths merge local and
 * remote copies, reset the local copy from the remote one, or migrate legacy favorites into this
 * format.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Diagnostics;
using System.Threading.Tasks;
using DMFSPAReference = RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.LocalService.Service;
using RallaVik.DMF.LocalService.Utilities;
using mvHttpClientHelper = RallaVik.DMF.LocalService.Utilities.RequestHelper;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.SharePoint.WebServices.DMF;
using RallaVik.SharePoint.Types.Utilities;
using Newtonsoft.Json;
using System.Security;

namespace RallaVik.DMF.LocalService.Sync
{
    /// <summary>
    /// All members are static and share s_syncResource; nothing in this class serializes calls, and
    /// each edit reads, changes and rewrites the entire list.
    /// </summary>
    public static class FavoriteSyncManager
    {
        /// <summary>
        /// Same file name for the local copy and the remote copy; GetRemoteJsonPath appends it to
        /// the sync folder.
        /// </summary>
        private const string FavoritesJson = "favorites.json.data";

        /// <summary>
        /// Made once per process, so the root group built in PopulateFavoriteTreeFromFavoriteItems
        /// gets a new ID on each run; it is never written to the favorites file.
        /// </summary>
        private static readonly Guid s_favoriteRootGroupId = Guid.NewGuid();

        /// <summary>
        /// The local path never changes, so every FavoriteResource created below reuses it and only
        /// the remote path differs.
        /// </summary>
        private static readonly string s_localPath = Path.Combine(DMFUtilities.WindowsUtils.StoreLocation(), FavoritesJson);

        /// <summary>
        /// Computed once, when the class is first used, from the location saved at that moment. A
        /// blank location yields "/favorites.json.data", because TrimEnd leaves an empty string and
        /// the slash is still added.
        /// </summary>
        private static readonly string s_remotePath =
            GetRemoteJsonPath(DMFUtilities.DMFSettings.Current.SyncFavoritesLocation.Value);

        /// <summary>
        /// The one resource every read and write goes through. It is replaced rather than updated
        /// when the remote path changes, so any code that may swap it must read the field again
        /// afterwards.
        /// </summary>
        private static FavoriteResource s_syncResource = new FavoriteResource(s_remotePath, s_localPath);

        /// <summary>
        /// Returns the favorites tree, first trying to fill in a missing sync location when syncing
        /// is switched on but no folder has been chosen yet.
        /// </summary>
        public static async Task<FavouriteRootVM> GetSynchronizedFavoritesAsync()
        {
            // Taken before the fallback below, which can turn it to true once a default location
            // has been found.
            var isRemoteSyncEnabled = IsRemoteSyncEnabled();
            // Only the case "sync on, location blank" triggers the lookup; with syncing off, a
            // blank location is left as it is.
            if (string.IsNullOrWhiteSpace(DMFUtilities.DMFSettings.Current.SyncFavoritesLocation.Value) &&
                DMFUtilities.DMFSettings.Current.SyncFavorites.Value)
            {
                DMFUtilities.Trace.WriteInformation(
                    "Sync favorites is enabled but sync favorites location is not set. " +
                    "Trying to find default sync favorites location.");

                // This call also swaps s_syncResource itself. On any failure it returns an empty
                // string, and the settings then stay unchanged.
                var defaultSyncFavoritesLocation = 
                    await GetDefaultSyncFavoriteLocationAsync().ConfigureAwait(false);

                if (!string.IsNullOrWhiteSpace(defaultSyncFavoritesLocation))
                {
                    DMFUtilities.Trace.WriteInformation(
                        $"Default sync favorites location found: '{defaultSyncFavoritesLocation}'.");
                    s_syncResource = new FavoriteResource(
                        GetRemoteJsonPath(defaultSyncFavoritesLocation), s_localPath);
                    isRemoteSyncEnabled = true;
                    // Saving the found location means later calls see it as set,
                    // IsRemoteSyncEnabled turns true for them, and this lookup is skipped.
                    DMFUtilities.DMFSettings.Current.SyncFavoritesLocation.Value = defaultSyncFavoritesLocation;
                    LocalDMFService.Current.SaveUserOptions(DMFUtilities.DMFSettings.Current);
                }
            }

            var favorites = await s_syncResource.GetFavoritesAsync(isRemoteSyncEnabled).ConfigureAwait(false);

            // Reconciles into the cached tree, so view-model objects whose IDs still match are
            // kept and updated instead of being rebuilt.
            var favoritesVm = GetUpdatedFavoritesTree(favorites.ToList());
            return favoritesVm;
        }

        /// <summary>
        /// The order is fixed: read local, clear the local file and ETag, read remote, merge local
        /// into remote, then write. Returns false on any failure after trying to put the local list
        /// back.
        /// </summary>
        public static async Task<bool> MergeLocalAndRemoteFavoritesAsync(string remoteSyncLocation)
        {
            // Merges local and remote favorites and results in the union of these favorites.
            // Assumes that the remote path is already existing.
            List<FavoriteItem> localFavoritesList = null;
            try
            {
                // Points the resource at the given folder first, so both reads and the final write
                // use that location.
                EnsureCorrectRemotePath(remoteSyncLocation);
                localFavoritesList = await GetFavoritesListAsync(false).ConfigureAwait(false);
                // The local list is already held in memory, so the local file is removed and the
                // ETag reset before the remote read; if anything fails from here on, the catch
                // block writes the held list back.
                await s_syncResource.DeleteLocalFileAsync().ConfigureAwait(false);
                s_syncResource.ResetETag();
                var remoteFavoritesList = await GetFavoritesListAsync(true).ConfigureAwait(false);
                // Matches are made on ID plus exact title. Example: local [A(id1), B(id2)] and
                // remote [A(id1), C(id3)] give [A, C, B]; A's children are merged recursively and
                // B is appended with its whole subtree.
                MergeLocalFavorites(localFavoritesList, remoteFavoritesList);
                // Sorted after the merge, so the appended local items do not simply stay at the
                // end.
                SortFavorites(remoteFavoritesList);
                await s_syncResource.UpdateFavoritesAsync(remoteFavoritesList, true);
                return true;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(
                    $"Exception occurred while trying to merge local and remote favorites: {ex}");
                // Null means the failure came before or during the local read, so the local file
                // was not deleted yet and there is nothing to restore.
                if (localFavoritesList != null)
                {
                    try
                    {
                        // Written with remote sync off, to put back only what the local copy held
                        // before the merge began.
                        await s_syncResource.UpdateFavoritesAsync(localFavoritesList, false).ConfigureAwait(false);
                    }
                    catch (Exception restoreEx)
                    {
                        DMFUtilities.Trace.WriteError(
                            $"Exception occurred while trying to restore local favorites: {restoreEx}");
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// Adds a favorite or group, with its whole subtree, under the given parent. Returns false
        /// if the parent is not in the stored list or on any exception.
        /// </summary>
        public static async Task<bool> AddFavoriteItemOrGroupAsync(TreeItemVM parentNode, TreeItemVM itemToAdd)
        {
            try
            {
                var favoritesList = await GetFavoritesListAsync(IsRemoteSyncEnabled()).ConfigureAwait(false);
                // The root node stands for the top-level list itself; it has no entry of its own
                // in the file.
                if (IsFavoriteRootNode(parentNode))
                {
                    var favoriteItemToAdd = CreateFavoriteItemFromTreeItemVm(itemToAdd);
                    // An entry with the same ID and exact title is skipped, but the method still
                    // sorts, writes and returns true.
                    InsertFavoriteIntoList(favoritesList, favoriteItemToAdd);
                }
                else
                {
                    // Searched by ID alone, through every level, so a group nested at any depth
                    // can be the parent.
                    var parentFavoriteItem = FindTreeNodeWithId(favoritesList, parentNode.ID);

                    if (parentFavoriteItem == null)
                    {
                        DMFUtilities.Trace.WriteError(
                            $"Item with name '{itemToAdd.Name}' cannot be added to favorites as " +
                            $"selected favorite parent node '{parentNode.Name}' cannot be found."
                        );
                        return false;
                    }

                    var favoriteItemToAdd = CreateFavoriteItemFromTreeItemVm(itemToAdd);
                    InsertFavoriteIntoList(parentFavoriteItem.Items, favoriteItemToAdd);
                }

                // Only the top-level list is sorted; the Items of nested groups keep the order
                // they already had.
                SortFavorites(favoritesList);

                // The sync flag is read from the current settings again rather than reused from
                // the read above.
                await s_syncResource.UpdateFavoritesAsync(favoritesList, IsRemoteSyncEnabled()).ConfigureAwait(false);

                return true;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(
                    $"Failed to add new favorite '{itemToAdd.Name}' (is favorite group: {itemToAdd is FavouriteGroupVM}) " +
                    $"to parent node '{parentNode.Name}': {ex}"
                );

                return false;
            }
        }

        /// <summary>
        /// Removes a favorite or group from the given parent. It also returns true when the item is
        /// already missing there or stored under another title, and in that case nothing is
        /// written.
        /// </summary>
        public static async Task<bool> RemoveFavoriteItemOrGroupAsync(TreeItemVM parentNode, TreeItemVM itemToRemove)
        {
            try
            {
                var favoritesList = await GetFavoritesListAsync(IsRemoteSyncEnabled()).ConfigureAwait(false);
                if (IsFavoriteRootNode(parentNode))
                {
                    // The strict match needs ID and exact title for plain favorites, and ID alone
                    // for groups.
                    if (!TryRemoveFavoriteFromList(favoritesList, itemToRemove))
                    {
                        // On the same list the looser lookup then either finds nothing or finds
                        // the ID under another title, so this reports true without writing.
                        return HasFavoriteBeenMovedOrRenamed(favoritesList, itemToRemove);
                    }
                }
                else
                {
                    var parentFavoriteItem = FindTreeNodeWithId(favoritesList, parentNode.ID);

                    if (parentFavoriteItem == null)
                    {
                        // A warning rather than an error, because the parent may already have been
                        // removed elsewhere.
                        DMFUtilities.Trace.WriteWarning(
                            $"Failed to remove favorite node '{itemToRemove.Name}' (is favorite group: " +
                            $"{itemToRemove is FavouriteGroupVM}) from parent node '{parentNode.Name}'. " +
                            "Parent node could not be found."
                        );

                        // Checks the top-level list, not the missing parent: false only when an
                        // entry with this ID and the same name sits at the top level.
                        return HasFavoriteBeenMovedOrRenamed(favoritesList, itemToRemove);
                    }

                    if (!TryRemoveFavoriteFromList(parentFavoriteItem.Items, itemToRemove))
                    {
                        return HasFavoriteBeenMovedOrRenamed(parentFavoriteItem.Items, itemToRemove);
                    }
                }

                // Same write path as adding: sort the top level, then store the whole list.
                SortFavorites(favoritesList);

                await s_syncResource.UpdateFavoritesAsync(favoritesList, IsRemoteSyncEnabled()).ConfigureAwait(false);

                return true;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(
                    $"Failed to remove favorite '{itemToRemove.Name}' (is favorite group: {itemToRemove is FavouriteGroupVM}) " +
                    $"from parent node '{parentNode.Name}': {ex}"
                );

                return false;
            }
        }

        /// <summary>
        /// Renames a favorite or group found among the direct children of the given parent. Returns
        /// false if it cannot be found or on any exception.
        /// </summary>
        public static async Task<bool> RenameFavoriteItemOrGroupAsync(
            TreeItemVM parentNode, TreeItemVM itemToRename, string newName)
        {
            try
            {
                var favoritesList = await GetFavoritesListAsync(IsRemoteSyncEnabled()).ConfigureAwait(false);

                // Only the parent's direct children are searched, not deeper levels.
                var itemToFind = FindTreeNodeInFavoritesItems(favoritesList, itemToRename, parentNode);

                if (itemToFind == null)
                {
                    DMFUtilities.Trace.WriteError(
                        $"Failed to rename '{itemToRename.Name}' (is favorite group: " +
                        $"{itemToRename is FavouriteGroupVM}) to new name '{newName}'. Tree node could not be found."
                    );

                    return false;
                }

                // Only the stored title changes; path, ID and children stay, and the caller's view
                // model is not touched here.
                itemToFind.Title = newName;

                // Renaming can change the item's place in the title order, so the top level is
                // re-sorted before writing.
                SortFavorites(favoritesList);

                await s_syncResource.UpdateFavoritesAsync(favoritesList, IsRemoteSyncEnabled()).ConfigureAwait(false);

                return true;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(
                $"Failed to rename favorite '{itemToRename.Name}' (is favorite group: {itemToRename is FavouriteGroupVM}) " +
                $"to new name '{newName}': {ex}"
                );

                return false;
            }
        }

        /// <summary>
        /// Reacts to saved options. With syncing off it returns at once and leaves the current
        /// resource in place.
        /// </summary>
        public static void UserOptionsChanged(UserOptions userOptions)
        {
            if (!userOptions.SyncFavorites.Value)
            {
                return;
            }

            var newPath = GetRemoteJsonPath(userOptions.SyncFavoritesLocation.Value);
            // Compared without regard to case, so a location differing only in letter case keeps
            // the current resource and its state.
            if (s_syncResource.Path.Equals(newPath, StringComparison.OrdinalIgnoreCase))
            {
                return;
            }

            // Replaced even when the new location is blank, in which case the path is
            // "/favorites.json.data"; the reload below runs only for a non-empty location.
            s_syncResource = new FavoriteResource(newPath, s_localPath);
            if (!string.IsNullOrEmpty(userOptions.SyncFavoritesLocation.Value))
            {
                // Started in the background and not awaited, so this method returns before the
                // tray's favorites cache is reloaded.
                Task.Run(() => LocalServiceApplication.Current.TrayApp.LoadSynchronizedFavoritesCacheAsync()
                    .ConfigureAwait(false));
            }
        }

        /// <summary>
        /// Needs no path check, because the local path is the same for every resource.
        /// </summary>
        public static async Task<bool> LocalFavoritesExistAsync()
        {
            return await s_syncResource.LocalFileExistsAsync();
        }

        public static async Task<bool> RemoteFavoritesExistAsync(string remoteSyncLocation)
        {
            // Switches the resource to the given folder before checking, so the check applies to
            // that folder and not to the previous one.
            EnsureCorrectRemotePath(remoteSyncLocation);
            return await s_syncResource.RemoteFileExistsAsync().ConfigureAwait(false);
        }

        public static async Task<bool> LocalAndRemoteFavoritesExistAsync(string remoteSyncLocation)
        {
            EnsureCorrectRemotePath(remoteSyncLocation);
            // Both checks run at the same time through SyncedFavoritesExistAsync; the result is
            // true only if both files exist.
            return (await SyncedFavoritesExistAsync().ConfigureAwait(false)).All(x => x);
        }

        /// <summary>
        /// Finds or creates a default sync folder and points s_syncResource at it. It does not save
        /// the setting and returns an empty string when no folder can be had.
        /// </summary>
        public static async Task<string> GetDefaultSyncFavoriteLocationAsync(string serverPath = "")
        {
            try
            {
                // An explicit server path skips the server search and is used as given.
                if (string.IsNullOrWhiteSpace(serverPath))
                {
                    var servers = DMFUtilities.ServerCollection.Current.GetServers();
                    if (!servers.Any())
                    {
                        return string.Empty;
                    }

                    // Find returns the first server in list order that is flagged as Microsoft 365
                    // and whose path is a OneDrive path.
                    var defaultServer = servers.Find(server =>
                            server.Is365 != null &&
                            server.Is365.Value &&
                            SPOUtility.IsOneDrive(server.path));

                    if (defaultServer == null)
                    {
                        DMFUtilities.Trace.WriteWarning(
                            "Failed to set default sync favorite location as no OneDrive server was found.");
                        return string.Empty;
                    }

                    // The server's full absolute URI is handed to the resolver as the base for the
                    // default folder.
                    serverPath = defaultServer.path.AbsoluteUri;
                }

                var syncLocation = await SyncLocationResolver.GetOrCreateDefaultSyncLocationAsync(serverPath)
                    .ConfigureAwait(false);

                // An empty result leaves s_syncResource unchanged.
                if (string.IsNullOrEmpty(syncLocation))
                {
                    return string.Empty;
                }

                // Swapped here, before returning, so callers that read favorites next already use
                // the new folder.
                s_syncResource = new FavoriteResource(GetRemoteJsonPath(syncLocation), s_localPath);
                return syncLocation;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Failed to set default sync favorite location: {ex}");
                return string.Empty;
            }
        }

        /// <summary>
        /// Chooses between restoring and migrating: if either the local or the remote file already
        /// exists, the local copy is rebuilt from them; otherwise legacy favorites are converted.
        /// </summary>
        public static async Task<bool> RestoreOrMigrateFavoritesAsync(
            bool isRemoteSyncEnabled, string remoteSyncLocation)
        {
            if (await LocalOrRemoteFavoritesExistAsync(remoteSyncLocation).ConfigureAwait(false))
            {
                DMFUtilities.Trace.WriteInformation("Local or remote favorites exist: Resetting local favorites");
                // The reset is told not to delete the local file, and its result is not checked;
                // this branch always reports true.
                await ResetLocalFavoritesAsync(false, remoteSyncLocation).ConfigureAwait(false);
                return true;
            }

            var result = await MigrateFavoritesAsync(isRemoteSyncEnabled).ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// Rebuilds the local copy from the remote one, optionally deleting the local file first.
        /// Returns false on any exception.
        /// </summary>
        public static async Task<bool> ResetLocalFavoritesAsync(bool purgeLocalFavorites, string remoteSyncLocation)
        {
            try
            {
                if (purgeLocalFavorites)
                {
                    // Deleted before the path switch, so this removes the local file, whose path
                    // never changes anyway.
                    await s_syncResource.DeleteLocalFileAsync().ConfigureAwait(false);
                }

                EnsureCorrectRemotePath(remoteSyncLocation);
                // Dropping the stored ETag before reading means the read does not rely on a tag
                // kept from an earlier request.
                s_syncResource.ResetETag();
                var favoritesList = await GetFavoritesListAsync(true).ConfigureAwait(false);
                SortFavorites(favoritesList);
                // Written with remote sync on, so the sorted list is stored for both copies
                // through the resource.
                await s_syncResource.UpdateFavoritesAsync(favoritesList, true).ConfigureAwait(false);

                return true;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(
                    $"Exception occurred while trying to reset local synced favorites: {ex}");
                return false;
            }
        }

        /// <summary>
        /// Converts the legacy favorites found in the cache under "Favourites". If the remote copy
        /// already has favorites, the converted ones are added to it as a single new group;
        /// otherwise the converted list is written as is.
        /// </summary>
        public static async Task<bool> MigrateFavoritesAsync(bool isRemoteSyncEnabled)
        {
            DMFUtilities.Trace.WriteInformation(
                $"Migrating legacy XML favorites to synced favorites with " +
                $"parameter {nameof(isRemoteSyncEnabled)}: {isRemoteSyncEnabled}"
            );

            try
            {
                var favoritesList = new List<FavoriteItem>();

                // Clears the synced favorites cache before the legacy data is loaded.
                await LocalDMFService.Current.ClearSyncedFavoritesCacheAsync();

                // Load legacy XML favorites
                LocalServiceApplication.Current.TrayApp.LoadLegacyFavoritesCache(null);

                // The value must both exist and be non-null; otherwise migration goes on with an
                // empty list.
                if (LocalServiceCache.Default.TryGetValue("Favourites",
                        out FavouriteRootVM unsyncedFavoritesVm) && unsyncedFavoritesVm != null)
                {
                    // Convert favorites from WPFExtensions to LocalService.Sync format
                    favoritesList = GenerateFavoritesListFromFavoriteRootVm(unsyncedFavoritesVm).ToList();
                    SortFavorites(favoritesList);
                }
                else
                {
                    // Not fatal: an empty list is still written below when no remote favorites are
                    // found.
                    DMFUtilities.Trace.WriteWarning("Could not load favorite cache value with key 'Favourites'.");
                }

                // Check if remote favorites already exist
                if (isRemoteSyncEnabled)
                {
                    DMFUtilities.Trace.WriteInformation(
                        "Remote sync is enabled, checking for remote favorites after migrating.");
                    var remoteFavorites = await GetFavoritesListAsync(true).ConfigureAwait(false);
                    // An empty remote list counts as "nothing there", and the converted favorites
                    // are written directly instead.
                    if (remoteFavorites.Any())
                    {
                        DMFUtilities.Trace.WriteInformation(
                            $"Detected already existing favorites at remote location after migrating.");
                        // Existing remote favorites are kept; the converted ones go into one new
                        // group instead of being mixed into the top level.
                        await AddMigratedFavoritesToExistingFavoritesAsync(
                            favoritesList, remoteFavorites);
                        return true;
                    }
                }

                // Writes the whole list, even when it is empty.
                await s_syncResource.UpdateFavoritesAsync(favoritesList, isRemoteSyncEnabled).ConfigureAwait(false);
                return true;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Exception occurred while trying to migrate favorites: {ex}");
                return false;
            }
        }

        /// <summary>
        /// Checks that the remote location is a folder the REST service can describe and that
        /// belongs to a list. A blank location counts as valid.
        /// </summary>
        public static async Task<bool> IsFavoriteSyncLocationValidAsync(string remoteSyncLocation)
        {
            if (string.IsNullOrWhiteSpace(remoteSyncLocation))
            {
                // Blank means no remote sync, which is an allowed setting.
                return true;
            }

            try
            {
                // Example: "  Shared/Folder/ " becomes "Shared/Folder" before the web URL and the
                // server-relative URL are derived from it.
                var trimmedLocation = remoteSyncLocation.Trim().TrimEnd('/');
                var serverUrl = LiteServerUtils.GetWebUrlFromUrl(trimmedLocation);
                var serverRelativeUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(trimmedLocation);
                var endpoint = SharePointRESTData.GetFolderPropertyByServerRelativeUrlEndpoint(
                    serverUrl, serverRelativeUrl, "Properties");
                // A fresh GUID is passed with each call, so every check goes out as its own
                // request.
                var folderProperties = await mvHttpClientHelper.GetJsonRequestDataAsync<FolderProperties>(
                    endpoint, serverUrl, false, Guid.NewGuid());
                // A folder outside any list comes back with an empty ListId and is rejected.
                return folderProperties != null && folderProperties.ListId != Guid.Empty;
            }
            catch (Exception ex)
            {
                // Logged only as information, because an invalid location entered by the user is
                // an expected outcome.
                DMFUtilities.Trace.WriteInformation(
                    $"Exception occurred while trying to determine whether remote sync location " +
                    $"'{remoteSyncLocation}' is valid: {ex}");
                return false;
            }
        }

        /// <summary>
        /// Example: "Folder/" and "Folder" both give "Folder/favorites.json.data", since trailing
        /// slashes are trimmed before one is added.
        /// </summary>
        private static string GetRemoteJsonPath(string remoteSyncLocation)
        {
            return string.Format($"{remoteSyncLocation.TrimEnd('/')}/{FavoritesJson}");
        }

        /// <summary>
        /// A null node matches neither pattern and is therefore not treated as the root.
        /// </summary>
        private static bool IsFavoriteRootNode(TreeItemVM parentNode)
        {
            // The root is recognised by its flag together with its localized display name compared
            // exactly; the tree's root itself (a FavouriteRootVM) stands for it too.
            return parentNode is FavouriteRootVM || parentNode is FavouriteGroupVM favouriteGroupVm && favouriteGroupVm.IsRootNode &&
                   favouriteGroupVm.Name.Equals(DMFApplication.Current.GetStringResource("_DMF_P6_MyFavorites"),
                       StringComparison.Ordinal);
        }

        /// <summary>
        /// Sorts only the list it is given, in place; the Items of nested groups are left
        /// untouched.
        /// </summary>
        private static void SortFavorites(List<FavoriteItem> favoritesList)
        {
            favoritesList.Sort(SortByGroupAndTitle);
        }

        /// <summary>
        /// Starts both existence checks at once and waits for both; the array holds local first,
        /// then remote.
        /// </summary>
        private static async Task<bool[]> SyncedFavoritesExistAsync()
        {
            return await Task.WhenAll(
                s_syncResource.LocalFileExistsAsync(),
                s_syncResource.RemoteFileExistsAsync()).ConfigureAwait(false);
        }

        /// <summary>
        /// Remote sync counts as on only when the switch is set and a non-blank location exists.
        /// </summary>
        private static bool IsRemoteSyncEnabled()
        {
            return DMFUtilities.DMFSettings.Current.SyncFavorites.Value &&
                   !string.IsNullOrWhiteSpace(DMFUtilities.DMFSettings.Current.SyncFavoritesLocation.Value);
        }

        /// <summary>
        /// Creates a new resource only when the path really changes (ignoring case), so an
        /// unchanged location keeps the resource and its ETag.
        /// </summary>
        private static void EnsureCorrectRemotePath(string remoteSyncLocation)
        {
            var newPath = GetRemoteJsonPath(remoteSyncLocation);
            if (s_syncResource.Path.Equals(newPath, StringComparison.OrdinalIgnoreCase))
            {
                return;
            }

            s_syncResource = new FavoriteResource(newPath, s_localPath);
        }

        private static async Task<List<FavoriteItem>> GetFavoritesListAsync(bool isRemoteSyncEnabled)
        {
            // Materialized into a List so callers can sort, add and remove in place before writing
            // it back.
            return (await s_syncResource.GetFavoritesAsync(isRemoteSyncEnabled).ConfigureAwait(false)).ToList();
        }

        private static async Task<bool> LocalOrRemoteFavoritesExistAsync(string remoteSyncLocation)
        {
            EnsureCorrectRemotePath(remoteSyncLocation);

            // True if at least one of the local and remote files exists.
            return (await SyncedFavoritesExistAsync().ConfigureAwait(false)).Any(x => x);
        }

        /// <summary>
        /// Builds the root group under the tree root and fills it from the stored items; its ID is
        /// the per-process s_favoriteRootGroupId.
        /// </summary>
        private static void PopulateFavoriteTreeFromFavoriteItems(
            TreeItemVM favoriteRootVm, IEnumerable<FavoriteItem> favoriteItems)
        {
            var favoriteGroup = new FavouriteGroupVM
            {
                Name = DMFApplication.Current.GetStringResource("_DMF_P6_MyFavorites"),
                ID = s_favoriteRootGroupId,
                IsRootNode = true,
                IsExpanded = true
            };
            favoriteRootVm.Children.Add(favoriteGroup);
            AddFavoriteItemsToGroup(favoriteItems, favoriteGroup);
        }

        /// <summary>
        /// Returns the cached tree updated in place when one exists, or a freshly built tree when
        /// the cache holds none.
        /// </summary>
        private static FavouriteRootVM GetUpdatedFavoritesTree(IEnumerable<FavoriteItem> favoriteItems)
        {
            if (!LocalServiceCache.Default.TryGetValue<FavouriteRootVM>(
                    nameof(LocalServiceCache.SyncedFavorites), out var cachedFavoritesVm) ||
                cachedFavoritesVm == null)
            {
                DMFUtilities.Trace.WriteWarning(
                    $"Could not load favorite cache value with key '{nameof(LocalServiceCache.SyncedFavorites)}'.");
                var favoriteRootVm = new FavouriteRootVM();
                PopulateFavoriteTreeFromFavoriteItems(favoriteRootVm, favoriteItems);
                return favoriteRootVm;
            }

            // The first group child is taken as the root group of the cached tree.
            var favoritessGroup = cachedFavoritesVm.Children?.First(
                x => x is FavouriteGroupVM) as FavouriteGroupVM;
            if (favoritessGroup != null)
            {
                // Push favorites are left out, so they are never deleted or renamed from the
                // stored list and stay in the tree.
                var cachedFavorites = favoritessGroup.Children.Where(
                    group => !group.IsPushFavourite).ToList();

                UpdateCachedFavoritesFromSyncedFavorites(
                    favoriteItems.ToList(), cachedFavorites, favoritessGroup);
            }

            return cachedFavoritesVm;
        }

        /// <summary>
        /// Makes one level of cached nodes match the stored list, then recurses into groups.
        /// syncedFavorites is consumed: matched entries are removed, and whatever is left is
        /// inserted as new.
        /// </summary>
        private static void UpdateCachedFavoritesFromSyncedFavorites(
            List<FavoriteItem> syncedFavorites, List<TreeItemVM> cachedFavorites,
            TreeItemVM parentGroup)
        {
            // Delete favorites which are not in synced favorites anymore
            var nodesToDelete = cachedFavorites.GroupBy(c => c.ID).Count() != cachedFavorites.Count
                ? cachedFavorites.Where(f => FindTopLevelNode(syncedFavorites, f, true) == null).ToList()
                : cachedFavorites.Where(f => FindTopLevelNode(syncedFavorites, f) == null).ToList();

            // Removes the nodes only from this working list; the real children collection is
            // rebuilt further down.
            cachedFavorites.RemoveAll(n => nodesToDelete.Contains(n));

            foreach (var cachedFavorite in cachedFavorites)
            {
                // Example: cached [A(id1), B(id2)] and stored [A2(id1), C(id3)] with unique IDs: B
                // was deleted above, A matches by ID and is renamed A2, and C is left over for
                // insertion.
                var syncedFavorite = FindTopLevelNode(syncedFavorites, cachedFavorite);

                if (syncedFavorite == null)
                {
                    DMFUtilities.Trace.WriteWarning(
                        "Failed to find corresponding sync favorite for cached favorite with name: " +
                        cachedFavorite.Name);
                    continue;
                }

                // Removing the match stops it from being inserted again as a missing favorite
                // below.
                syncedFavorites.Remove(syncedFavorite);
                cachedFavorite.Name = syncedFavorite.Title;

                if (cachedFavorite is FavouriteGroupVM groupVm)
                {
                    // Passes the stored item's own Items list, so matched children are removed
                    // from that list as well.
                    UpdateCachedFavoritesFromSyncedFavorites(syncedFavorite.Items, groupVm.Children.ToList(), groupVm);
                }
            }

            if (nodesToDelete.Count > 0)
            {
                // Assigns a new collection instead of removing nodes one by one from the existing
                // one.
                parentGroup.Children = new System.Collections.ObjectModel.ObservableCollection<TreeItemVM>(
                    parentGroup.Children.Where(c => !nodesToDelete.Contains(c)));
            }

            if (syncedFavorites.Count > 0)
            {
                // Only entries that matched no cached node remain here.
                InsertMissingFavorites(syncedFavorites, parentGroup);
            }
        }

        /// <summary>
        /// Adds the leftover stored items and then re-sorts the whole child list: groups first,
        /// then by name.
        /// </summary>
        private static void InsertMissingFavorites(
            IEnumerable<FavoriteItem> syncedFavorites, TreeItemVM parentGroup)
        {
            AddFavoriteItemsToGroup(syncedFavorites, parentGroup);

            // False sorts before true, so groups come first; names use the default string
            // comparison. Push favorites are sorted together with the rest.
            var syncedFavoritesSortedByName =
                parentGroup.Children.OrderBy(f => !(f is FavouriteGroupVM)).ThenBy(f => f.Name).ToList();
            // Cleared and refilled so the same collection instance is kept.
            parentGroup.Children.Clear();
            syncedFavoritesSortedByName.ForEach(c => parentGroup.Children.Add(c));
        }

        /// <summary>
        /// Walks the stored items depth first, creating a group view model for each group and
        /// filling it before moving on.
        /// </summary>
        private static void AddFavoriteItemsToGroup(IEnumerable<FavoriteItem> favoriteItems, TreeItemVM favoriteGroup)
        {
            foreach (var favoriteItem in favoriteItems)
            {
                if (favoriteItem.ItemType == FavoriteItemType.Group)
                {
                    var newFavoriteGroup = AddFavoriteGroupToGroup(favoriteGroup, favoriteItem);
                    AddFavoriteItemsToGroup(favoriteItem.Items, newFavoriteGroup);
                }
                else
                {
                    AddFavoriteItemToGroup(favoriteGroup, favoriteItem);
                }
            }
        }

        /// <summary>
        /// The group takes the stored ID and title, and is linked to its parent both ways.
        /// </summary>
        private static FavouriteGroupVM AddFavoriteGroupToGroup(TreeItemVM favoriteGroup, FavoriteItem favoriteItem)
        {
            var newFavoriteGroup = new FavouriteGroupVM
            {
                Name = favoriteItem.Title,
                ID = favoriteItem.Id,
                Parent = favoriteGroup
            };

            favoriteGroup.Children.Add(newFavoriteGroup);
            return newFavoriteGroup;
        }

        /// <summary>
        /// Items with no Type are skipped, as are types not listed below; a search item is added
        /// only if its data can be read.
        /// </summary>
        private static void AddFavoriteItemToGroup(TreeItemVM favoriteGroup, FavoriteItem favoriteItem)
        {
            if (favoriteItem.Type == null)
            {
                return;
            }

            TreeItemVM vm;
            switch (favoriteItem.Type)
            {
                case FavoriteType.Folder:
                case FavoriteType.DocumentSet:
                    // Folders and document sets share one view model, and the flag keeps them
                    // apart when the type is read back.
                    vm = new LiteFavouriteFolderVM(favoriteItem.Title, favoriteItem.Path)
                    {
                        ID = favoriteItem.Id, Parent = favoriteGroup,
                        IsDocumentSet = favoriteItem.Type == FavoriteType.DocumentSet
                    };
                    favoriteGroup.Children.Add(vm);
                    break;
                case FavoriteType.Library:
                    vm = new LiteFavouriteListVM(favoriteItem.Title, favoriteItem.Path)
                    {
                        ID = favoriteItem.Id, Parent = favoriteGroup
                    };
                    favoriteGroup.Children.Add(vm);
                    break;
                case FavoriteType.Web:
                    vm = new LiteFavouriteWebVM(favoriteItem.Title, favoriteItem.Path)
                    {
                        ID = favoriteItem.Id, Parent = favoriteGroup
                    };
                    favoriteGroup.Children.Add(vm);
                    break;
                case FavoriteType.Site:
                case FavoriteType.TeamsSite:
                case FavoriteType.PersonalSite:
                    // All three site kinds share one view model, and the flags keep Teams and
                    // personal sites apart for GetLiteFavoriteSiteVmType.
                    vm = new LiteFavouriteSiteVM(favoriteItem.Title, favoriteItem.Path)
                    {
                        ID = favoriteItem.Id, Parent = favoriteGroup,
                        IsTeamsSite = favoriteItem.Type == FavoriteType.TeamsSite,
                        IsPersonalSite = favoriteItem.Type == FavoriteType.PersonalSite
                    };
                    favoriteGroup.Children.Add(vm);
                    break;
                case FavoriteType.Search:
                    if (TryCreateLiteFavoriteSearchVm(favoriteItem, out vm))
                    {
                        // Parent is set here because TryCreateLiteFavoriteSearchVm leaves it
                        // unset.
                        vm.Parent = favoriteGroup;
                        favoriteGroup.Children.Add(vm);
                    }
                    break;
            }
        }

        /// <summary>
        /// Builds a search view model from the item's Data, which must hold a non-blank "MaskName"
        /// and a non-blank "Values" text that parses as a JSON object of string values. Any other
        /// case logs a warning and returns false.
        /// </summary>
        private static bool TryCreateLiteFavoriteSearchVm(FavoriteItem favoriteItem, out TreeItemVM vm)
        {
            vm = null;
            try
            {
                // A null Data is treated like an empty one and is rejected below.
                var dataDict = favoriteItem.Data ?? new Dictionary<string, object>();
                if (!dataDict.Any())
                {
                    DMFUtilities.Trace.WriteWarning("Data");
                    return false;
                }

                var maskName = dataDict.ContainsKey("MaskName")
                    ? favoriteItem.Data["MaskName"]?.ToString() ?? string.Empty
                    : string.Empty;

                if (string.IsNullOrWhiteSpace(maskName))
                {
                    DMFUtilities.Trace.WriteWarning("MaskName");
                    return false;
                }

                var rawValues = dataDict.ContainsKey("Values")
                    ? favoriteItem.Data["Values"]?.ToString() ?? string.Empty
                    : string.Empty;

                if (string.IsNullOrWhiteSpace(rawValues))
                {
                    DMFUtilities.Trace.WriteWarning("Values");
                    return false;
                }

                // Parse errors land in the catch block, which turns them into a false result.
                IDictionary<string, string> values =
                    System.Text.Json.JsonSerializer.Deserialize<IDictionary<string, string>>(rawValues);

                vm = new LiteFavoriteSearchVM(favoriteItem.Title, favoriteItem.Path, maskName, values)
                {
                    ID = favoriteItem.Id
                };
                return true;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning(ex.ToString());
                return false;
            }
        }

        /// <summary>
        /// Converts a view model, together with any children, into a stored item. Groups get no
        /// Type or Data; every other item gets both filled from its view-model type.
        /// </summary>
        private static FavoriteItem CreateFavoriteItemFromTreeItemVm(TreeItemVM treeItemVm)
        {
            var favoriteItem = new FavoriteItem
            {
                Title = treeItemVm.Name, Path = treeItemVm.Path ?? string.Empty,
                Id = treeItemVm.ID, ItemType = GetFavoriteItemTypeFromTreeItem(treeItemVm)
            };

            if (treeItemVm is FavouriteGroupVM favGroup)
            {
                // Recursion goes through CreateFavoriteItemFromTreeItemVm, so nested groups are
                // converted down to any depth.
                AddFavoriteGroupChildren(favGroup, favoriteItem);
                return favoriteItem;
            }

            favoriteItem.Type = GetFavoriteTypeFromTreeItem(treeItemVm);
            SetFavoriteItemAdditionalData(treeItemVm, favoriteItem);
            return favoriteItem;
        }

        /// <summary>
        /// Null or empty children leave Items as it is.
        /// </summary>
        private static void AddFavoriteGroupChildren(FavouriteGroupVM favGroup, FavoriteItem favoriteItem)
        {
            if (favGroup.Children == null || !favGroup.Children.Any())
            {
                return;
            }

            // Push favorites inside a group are not filtered here; only ConvertFavorites skips
            // them, and only at the top level.
            foreach (var child in favGroup.Children)
            {
                var favItem = CreateFavoriteItemFromTreeItemVm(child);
                favoriteItem.Items.Add(favItem);
            }
        }

        /// <summary>
        /// Depth-first, parent before children, over each top-level entry in turn; returns the
        /// first item with that ID at any depth, ignoring titles.
        /// </summary>
        private static FavoriteItem FindTreeNodeWithId(IEnumerable<FavoriteItem> favoriteItems, Guid nodeId)
        {
            foreach (var favoriteItem in favoriteItems)
            {
                var foundItem = FindNodeById(favoriteItem, nodeId);
                if (foundItem != null)
                {
                    return foundItem;
                }
            }

            return null;
        }

        /// <summary>
        /// At the root, the top level is searched; otherwise the parent is found by ID at any
        /// depth, and only its direct children are searched.
        /// </summary>
        private static FavoriteItem FindTreeNodeInFavoritesItems(
            List<FavoriteItem> favoriteItems, TreeItemVM itemToFind, TreeItemVM parentNode)
        {
            if (IsFavoriteRootNode(parentNode))
            {
                return FindTopLevelNode(favoriteItems.ToList(), itemToFind);
            }

            foreach (var favoriteItem in favoriteItems)
            {
                var foundItem = FindNodeById(favoriteItem, parentNode.ID);
                if (foundItem != null)
                {
                    return FindTopLevelNode(foundItem.Items, itemToFind);
                }
            }

            return null;
        }

        /// <summary>
        /// True when the item is no longer in the list or is stored under another title; false only
        /// when it is still there with the same name.
        /// </summary>
        private static bool HasFavoriteBeenMovedOrRenamed(List<FavoriteItem> favoritesList, TreeItemVM itemToRemove)
        {
            var existingItemInList = FindTopLevelNode(favoritesList, itemToRemove);
            if (existingItemInList == null)
            {
                return true;
            }

            // Exact, case-sensitive comparison, so a change in letter case alone counts as a
            // rename.
            return !itemToRemove.Name.Equals(existingItemInList.Title, StringComparison.Ordinal);
        }

        /// <summary>
        /// Duplicates are judged by ID plus exact title, so the same ID under a new title is added.
        /// </summary>
        private static void InsertFavoriteIntoList(ICollection<FavoriteItem> favoritesList, FavoriteItem favoriteItemToAdd)
        {
            if (DoesFavoriteListContainItem(favoritesList, favoriteItemToAdd))
            {
                DMFUtilities.Trace.WriteInformation(
                    $"Item with name '{favoriteItemToAdd.Title}' and ID '{favoriteItemToAdd.Id}' " +
                    "already exists in list of favorites. Skip inserting item.");
                return;
            }

            favoritesList.Add(favoriteItemToAdd);
        }

        /// <summary>
        /// Reverses the ItemType comparison, so the greater ItemType value sorts first; within the
        /// same type, titles are compared without regard to case.
        /// </summary>
        private static int SortByGroupAndTitle(FavoriteItem x, FavoriteItem y)
        {
            var groupComparison = x.ItemType.CompareTo(y.ItemType);
            if (groupComparison > 0)
            {
                return -1;
            }
            if (groupComparison < 0)
            {
                return 1;
            }

            // Example: two items of the same type, "beta" and "Alpha", come out as Alpha then
            // beta.
            return string.Compare(x.Title, y.Title, StringComparison.OrdinalIgnoreCase);
        }

        private static bool TryRemoveFavoriteFromList(List<FavoriteItem> favoritesList, TreeItemVM treeItemToRemove)
        {
            // Strict matching is used, so only an entry with the same ID and, for plain favorites,
            // the same title is removed.
            var itemToRemove = FindTopLevelNode(favoritesList, treeItemToRemove, true);
            if (itemToRemove == null)
            {
                return false;
            }

            // Removes only the first match.
            favoritesList.Remove(itemToRemove);
            return true;
        }

        /// <summary>
        /// Groups match by ID alone. Plain favorites match by ID plus exact title when
        /// checkBothNameAndId is set; otherwise a unique ID is enough.
        /// </summary>
        private static FavoriteItem FindTopLevelNode(
            List<FavoriteItem> favoritesList, TreeItemVM treeItem, bool checkBothNameAndId = false)
        {
            if (treeItem is FavouriteGroupVM groupVm)
            {
                return favoritesList.Find(i => i.Id == groupVm.ID);
            }

            if (checkBothNameAndId)
            {
                return favoritesList.Find(i => i.Id == treeItem.ID && i.Title.Equals(treeItem.Name, StringComparison.Ordinal));
            }

            // Example: two entries with the same ID, titled "Docs" and "Docs 2", make the ID
            // ambiguous, so the lookup falls back to the exact title.
            var matchingItemsById = favoritesList.FindAll(i => i.Id == treeItem.ID);
            return matchingItemsById.Count == 1
                ? matchingItemsById[0]
                : favoritesList.Find(i => i.Id == treeItem.ID && i.Title.Equals(treeItem.Name, StringComparison.Ordinal));
        }

        private static bool DoesFavoriteListContainItem(IEnumerable<FavoriteItem> favoritesList, FavoriteItem favoriteItem)
        {
            // The same rule as FindRemoteItem: ID and case-sensitive title must both match.
            return favoritesList.Any(i => i.Id == favoriteItem.Id &&
                                          i.Title.Equals(favoriteItem.Title, StringComparison.Ordinal));
        }

        private static FavoriteItem FindRemoteItem(List<FavoriteItem> remoteFavorites, FavoriteItem item)
        {
            // Returns the first match in the list, or null.
            return remoteFavorites.Find(x => x.Id == item.Id && x.Title.Equals(item.Title, StringComparison.Ordinal));
        }

        private static FavoriteItem FindNodeById(FavoriteItem favoriteItem, Guid nodeId)
        {
            // Checks the node itself first, then its children in order; the search is lazy and
            // stops at the first hit.
            return favoriteItem.Id == nodeId
                ? favoriteItem
                : favoriteItem.Items.Select(item => FindNodeById(item, nodeId)).FirstOrDefault(n => n != null);
        }

        private static FavoriteItemType GetFavoriteItemTypeFromTreeItem(TreeItemVM treeItem)
        {
            // Any non-group view model counts as a plain favorite.
            return treeItem is FavouriteGroupVM ? FavoriteItemType.Group : FavoriteItemType.Favorite;
        }

        private static FavoriteType GetFavoriteTypeFromTreeItem(TreeItemVM treeItem)
        {
            // Cases are tried top to bottom, so the document-set checks come before the folder
            // cases, and a LiteFavouriteFolderVM without the flag falls through to Folder.
            // Unmatched types also become Folder.
            switch (treeItem)
            {
                case DocumentSetVM _: return FavoriteType.DocumentSet;
                case LiteFavouriteFolderVM { IsDocumentSet: true }: return FavoriteType.DocumentSet;
                case FolderVM _:
                case LiteFavouriteFolderVM _:
                    return FavoriteType.Folder;
                case ListVM _:
                case LiteFavouriteListVM _:
                    return FavoriteType.Library;
                case SiteVM siteVm: return GetSiteFavoriteType(siteVm);
                case LiteFavouriteSiteVM favoriteSiteVm: return GetLiteFavoriteSiteVmType(favoriteSiteVm);
                case LiteFavouriteWebVM _:
                case WebVM _:
                    return FavoriteType.Web;
                case LiteFavoriteSearchVM _:
                case SearchVM _:
                    return FavoriteType.Search;
                default: return FavoriteType.Folder;
            }
        }

        /// <summary>
        /// Personal site is checked before Teams, and a missing Site object gives a plain Site.
        /// </summary>
        private static FavoriteType GetSiteFavoriteType(SiteVM siteVm)
        {
            var site = siteVm.Site;

            if (site != null)
            {
                if (site.IsMySite)
                {
                    return FavoriteType.PersonalSite;
                }

                if (IsTeamsSite(site))
                {
                    return FavoriteType.TeamsSite;
                }
            }

            return FavoriteType.Site;
        }

        /// <summary>
        /// Only search view models carry extra data; every other type is left unchanged.
        /// </summary>
        private static void SetFavoriteItemAdditionalData(TreeItemVM treeItem, FavoriteItem favoriteItem)
        {
            switch (treeItem)
            {
                case SearchVM searchVm:
                    SetFavoriteSearchVmData(searchVm, favoriteItem);
                    break;
            }
        }

        /// <summary>
        /// Replaces the path with the search URI and stores the mask name and the non-blank control
        /// values under "Values".
        /// </summary>
        private static void SetFavoriteSearchVmData(SearchVM searchVm, FavoriteItem favoriteItem)
        {
            favoriteItem.Path = searchVm.CreateSearchUri();

            var dataDict = new Dictionary<string, string>();
            var maskName = searchVm.Mask.Name;
            favoriteItem.Data.Add("MaskName", maskName);

            foreach (var searchControlDefinition in searchVm.Mask.Controls)
            {
                // Header controls are skipped, and for a repeated control name the first value
                // found is kept.
                if (searchControlDefinition.Type == "TextHeader" || dataDict.ContainsKey(searchControlDefinition.Name))
                {
                    continue;
                }

                if (!searchControlDefinition.HasValue())
                {
                    continue;
                }

                var value = searchControlDefinition.ValueToString();
                if (!string.IsNullOrWhiteSpace(value))
                {
                    dataDict.Add(searchControlDefinition.Name, value);
                }
            }

            favoriteItem.Data.Add("Values", dataDict);
        }

        /// <summary>
        /// A site counts as a Teams site when its web template is "Group" or "TeamChannel",
        /// ignoring case.
        /// </summary>
        private static bool IsTeamsSite(DMFSPAReference.miveRenSite site)
        {
            return string.Equals(site.WebTemplate, "Group", StringComparison.OrdinalIgnoreCase)
                   || string.Equals(site.WebTemplate, "TeamChannel", StringComparison.OrdinalIgnoreCase);
        }

        private static FavoriteType GetLiteFavoriteSiteVmType(LiteFavouriteSiteVM liteFavoriteSiteVm)
        {
            // The personal flag wins over the Teams flag if both are set.
            if (liteFavoriteSiteVm.IsPersonalSite)
            {
                return FavoriteType.PersonalSite;
            }

            if (!liteFavoriteSiteVm.IsTeamsSite)
            {
                return FavoriteType.Site;
            }

            return FavoriteType.TeamsSite;
        }

        /// <summary>
        /// Adds local items missing from the remote list; for an item present in both, the remote
        /// entry is kept and the local children are merged into its children.
        /// </summary>
        private static void MergeLocalFavorites(IEnumerable<FavoriteItem> localFavorites, List<FavoriteItem> remoteFavorites)
        {
            foreach (var item in localFavorites)
            {
                var itemFromRemote = FindRemoteItem(remoteFavorites, item);

                if (itemFromRemote == null)
                {
                    remoteFavorites.Add(item);
                }
                else if (item.Items.Any())
                {
                    MergeLocalFavorites(item.Items, itemFromRemote.Items);
                }
            }
        }

        /// <summary>
        /// Converts the legacy tree into stored items, timing the work. On an exception it returns
        /// whatever items were converted before the failure.
        /// </summary>
        private static IEnumerable<FavoriteItem> GenerateFavoritesListFromFavoriteRootVm(TreeItemVM favoriteRootVm)
        {
            var stopwatch = new Stopwatch();
            var migratedFavorites = new List<FavoriteItem>();
            try
            {
                stopwatch.Start();
                // Only the first child is examined, and it must be the root group; otherwise
                // nothing is migrated.
                var parent = favoriteRootVm.Children.FirstOrDefault();
                if (!IsFavoriteRootNode(parent))
                {
                    return migratedFavorites;
                }

                ConvertFavorites(parent, migratedFavorites);
                return migratedFavorites;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(
                    $"Exception occurred while trying to generate favorite list from favorite root vm: {ex}");
                // migratedFavorites is filled item by item, so a partial list can come back from
                // here.
                return migratedFavorites;
            }
            finally
            {
                // Runs on every exit, including the early and failing returns, so the time is
                // always logged.
                stopwatch.Stop();
                DMFUtilities.Trace.WriteInformation(
                    $"Elapsed time for favorite migration (in ms): {stopwatch.ElapsedMilliseconds}");
            }
        }

        private static void ConvertFavorites(TreeItemVM parentTreeItemVm, ICollection<FavoriteItem> favorites)
        {
            // Push favorites are skipped only at this level; each remaining item is converted
            // together with its whole subtree.
            foreach (var treeItemVm in parentTreeItemVm.Children)
            {
                if (treeItemVm.IsPushFavourite)
                {
                    continue;
                }

                var favoriteItem = CreateFavoriteItemFromTreeItemVm(treeItemVm);
                favorites.Add(favoriteItem);
            }
        }

        /// <summary>
        /// Wraps the migrated items in one new group with a fresh ID, adds it to the existing list,
        /// sorts and writes with remote sync on.
        /// </summary>
        private static async Task AddMigratedFavoritesToExistingFavoritesAsync(
            List<FavoriteItem> migratedFavorites, List<FavoriteItem> existingFavorites)
        {
            var groupName = GenerateGroupNameForMigratedFavorites();
            DMFUtilities.Trace.WriteInformation(
                $"Adding migrated favorites to existing favorites using group '{groupName}'.");

            var groupToAdd = new FavoriteItem
            {
                Title = groupName,
                Id = Guid.NewGuid(),
                ItemType = FavoriteItemType.Group,
                Items = migratedFavorites,
            };

            existingFavorites.Add(groupToAdd);
            SortFavorites(existingFavorites);

            await s_syncResource.UpdateFavoritesAsync(existingFavorites, true).ConfigureAwait(false);
        }

        /// <summary>
        /// Names the group after the machine and the current UTC time, so each migration gets its
        /// own group.
        /// </summary>
        private static string GenerateGroupNameForMigratedFavorites()
        {
            var userName = "Unknown";

            try
            {
                // Despite the variable's name, this holds the machine name; "Unknown" stays if
                // reading it fails.
                userName = Environment.MachineName;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteInformation(
                    $"Exception occurred while trying to get machine name: {ex}");
            }

            // Machine name and timestamp are joined by an underscore; the timestamp is formatted
            // by DateTimeUtility.
            return userName + "_" + DateTimeUtility.ToSharePointISO8601String(DateTime.UtcNow);
        }
    }
}
