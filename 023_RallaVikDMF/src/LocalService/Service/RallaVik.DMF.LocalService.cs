/*
 * Keeps the recent-files list inside a RecentRootVM up to date when files are opened, re-reported
 * or marked as favourites, then persists it with SaveRecents. Each nested state class holds the
 * captured values for one operation and exposes small predicate or callback methods that the LINQ
 * queries and ProcessCallbacks calls use. Adding a file can also create or refresh a matching
 * recent location and trims the list to the configured maximum. Each trimmed entry may take its
 * location with it. Subscribers in LocalServiceCallbackSubscribers are told about each new, moved
 * or deleted entry. Only the batch update waits on s_recentsCacheSemaphore.
 */
#pragma warning disable 1591

using System.Linq;

namespace RallaVik.DMF.LocalService.Service
{
    public partial class LocalDMFService : RallaVik.DMF.ServiceTypes.ServiceContracts.ILocalDMFService, RallaVik.DMF.ServiceTypes.ServiceContracts.ILocalDMFServiceNoCallBack, RallaVik.DMF.ServiceTypes.ServiceContracts.IRegistryServices, RallaVik.DMF.ServiceTypes.ServiceContracts.IRegistryServicesNoCallBack
    {
        private sealed partial class RecentFilesRefreshState
        {
            /// <summary>
            /// Rebuilds the files node from cno's recents and puts it first in
            /// recentRootVm.Recents, replacing the first existing RecentFilesVM there and keeping
            /// that node's IsSelected so the selection survives the swap.
            /// </summary>
            internal void RefreshRecentFiles(object obj)
            {
                RallaVik.DMF.WPFExtensions.Models.RecentFilesVM sr = this.cno.GetRecents().GetRecentFilesVM();
                RallaVik.DMF.WPFExtensions.Models.RecentFilesVM dr = recentRootVm.Recents.FirstOrDefault(r => r is RallaVik.DMF.WPFExtensions.Models.RecentFilesVM) as RallaVik.DMF.WPFExtensions.Models.RecentFilesVM;
                if (dr != null)
                {
                    recentRootVm.Recents.Remove(dr);
                    sr.IsSelected = dr.IsSelected;
                }

                // The new node always goes to index 0, whether or not an old node was found, so
                // the files node ends up first in the list.
                recentRootVm.Recents.Insert(0, sr);
                LocalDMFService.SaveRecents(recentRootVm, true, true);
            }
        }

        /// <summary>
        /// State for refreshing a batch of recent-file entries; service and recentFiles must be set
        /// before AddRecentFilesAsync runs.
        /// </summary>
        private sealed class AddRecentFilesState
        {
            public RallaVik.DMF.LocalService.Service.LocalDMFService service;
            public System.Collections.Generic.List<RallaVik.DMF.Types.FileListItem> recentFiles;

            /// <summary>
            /// Waits on the shared semaphore so that no other holder of it edits the recents cache
            /// at the same time. Only items whose path already matches an entry's ActualItem path
            /// are touched; others are skipped, not added. Each match is replaced in place by a
            /// fresh RecentFileItem.
            /// </summary>
            internal async System.Threading.Tasks.Task AddRecentFilesAsync()
            {
                await RallaVik.DMF.LocalService.Service.LocalDMFService.s_recentsCacheSemaphore.WaitAsync();
                try
                {
                    RallaVik.DMF.WPFExtensions.Models.RecentRootVM recents = this.service.GetRecents();
                    RallaVik.DMF.WPFExtensions.Models.RecentFilesVM recentFilesVM = recents.GetRecentFilesVM();
                    foreach (RallaVik.DMF.Types.FileListItem item in this.recentFiles)
                    {
                        // A failure on one item is logged and the loop moves on to the next, so
                        // one bad item does not stop the batch or the save.
                        try
                        {
                            if (recentFilesVM.RecentFiles.Any(new ItemPathMatch { item = item }.MatchesActualItemPath))
                            {
                                RallaVik.DMF.Types.RecentFileItem recentFile = null;
                                // An item that is already a RecentFileItem is reused as it is; an
                                // SPFileItem is wrapped, and any other type leaves recentFile
                                // null.
                                if (item is RallaVik.DMF.Types.RecentFileItem)
                                {
                                    recentFile = item as RallaVik.DMF.Types.RecentFileItem;
                                }
                                else
                                {
                                    RallaVik.DMF.Types.SPFileItem originalItem = item as RallaVik.DMF.Types.SPFileItem;
                                    if (originalItem != null)
                                    {
                                        // Keeps the AccessType of the entry with the same
                                        // UniqueID, so a favourite stays a favourite; with no such
                                        // entry the new one is marked recent. Both get the current
                                        // time.
                                        RallaVik.DMF.Types.RecentFileItem previous = recentFilesVM.RecentFiles.FirstOrDefault(new OriginalItemMatch { originalItem = originalItem }.MatchesUniqueId);
                                        if (previous != null)
                                        {
                                            recentFile = new RallaVik.DMF.Types.RecentFileItem(originalItem, previous.AccessType, System.DateTime.Now);
                                        }
                                        else
                                        {
                                            recentFile = new RallaVik.DMF.Types.RecentFileItem(originalItem, RallaVik.DMF.Types.AccessTypes.recent, System.DateTime.Now);
                                        }
                                    }
                                }

                                // Finds the entry to replace by normalized path, then reinserts at
                                // the same index so the item keeps its position in the list.
                                RallaVik.DMF.Types.RecentFileItem existingRecentFile = recentFilesVM.RecentFiles.FirstOrDefault(new RecentFilePathMatch { recentFile = recentFile }.MatchesDecodedPath);
                                int oldIndex = recentFilesVM.RecentFiles.IndexOf(existingRecentFile);
                                recentFilesVM.RecentFiles.Remove(existingRecentFile);
                                recentFile.NeedsUpdate = true; // this flag will ensure we refetch recent file list when UI is loaded
                                recentFilesVM.RecentFiles.Insert(oldIndex, recentFile);
                            }
                        }
                        catch (System.Exception ex)
                        {
                            DMFUtilities.Trace.WriteError("Error adding Recent Files item for " + item.FileName + " on location " + item.FullFilePath + ". " + ex.ToString());
                        }
                    }

                    // Saved once after the whole batch, and only if nothing outside the per-item
                    // try threw.
                    RallaVik.DMF.LocalService.Service.LocalDMFService.SaveRecents(recents, true, true);
                }
                catch (System.Exception ex)
                {
                    DMFUtilities.Trace.WriteError(ex.ToString());
                }
                finally
                {
                    // Released in finally so an error cannot leave the semaphore held and block
                    // later batches.
                    RallaVik.DMF.LocalService.Service.LocalDMFService.s_recentsCacheSemaphore.Release();
                }
            }
        }

        /// <summary>
        /// Predicate holder comparing a batch item's FullFilePath with an entry's ActualItem path.
        /// </summary>
        private sealed class ItemPathMatch
        {
            public RallaVik.DMF.Types.FileListItem item;
            internal bool MatchesActualItemPath(RallaVik.DMF.Types.RecentFileItem a)
            {
                // An entry with no ActualItem yields null here, and Equals(null) is false, so such
                // entries never match.
                return item.FullFilePath.Equals(((RallaVik.DMF.Types.SlimListItem)a).ActualItem?.FullFilePath);
            }
        }

        private sealed class RecentFilePathMatch
        {
            public RallaVik.DMF.Types.RecentFileItem recentFile;
            /// <summary>
            /// Paths are URL-decoded, stripped of leading and trailing slashes and lower-cased
            /// before comparing, e.g. "/sites/a/My%20Doc.docx/" becomes "sites/a/my doc.docx".
            /// </summary>
            internal bool MatchesDecodedPath(RallaVik.DMF.Types.RecentFileItem a)
            {
                return System.Web.HttpUtility.UrlDecode(((RallaVik.DMF.Types.FileListItem)a).FullFilePath).Trim(new char[] {
                            '/'}).ToLowerInvariant() == System.Web.HttpUtility.UrlDecode(((RallaVik.DMF.Types.FileListItem)recentFile).FullFilePath).Trim(new char[] {
                            '/'}).ToLowerInvariant();
            }
        }

        private sealed class OriginalItemMatch
        {
            public RallaVik.DMF.Types.SPFileItem originalItem;
            internal bool MatchesUniqueId(RallaVik.DMF.Types.RecentFileItem a)
            {
                // Plain string equality on UniqueID, so case and braces must match exactly, unlike
                // the normalized comparison in FavouriteRecentFileState.
                return (((RallaVik.DMF.Types.FileListItem)a).UniqueID == ((RallaVik.DMF.Types.FileListItem)originalItem).UniqueID);
            }
        }

        /// <summary>
        /// State for adding one opened file; the three delegate fields start null and are filled on
        /// first use so the same delegate is reused.
        /// </summary>
        private sealed class AddRecentFileState
        {
            public RallaVik.DMF.Types.RecentFileItem recentFile;
            public RallaVik.DMF.LocalService.Service.LocalDMFService service;
            public System.Func<RallaVik.DMF.WPFExtensions.Models.TreeItemVM, bool> locationFilter;
            public System.Func<RallaVik.DMF.ServiceTypes.Server, bool> serverFilter;
            public System.Action<RallaVik.DMF.ServiceTypes.ServiceContracts.IMessageCallbacks> newRecentFileCallback;
            /// <summary>
            /// Either inserts a new entry at the top or refreshes the matching one, notifies
            /// subscribers, trims the list to MaximumRecentFiles and saves. Any exception is logged
            /// and nothing is saved.
            /// </summary>
            internal void AddRecentFile(object obj)
            {
                try
                {
                    RecentFileUrlState urlState = new RecentFileUrlState();
                    // EnsureItem is tried only when ActualItem is missing; if it is still missing
                    // or has a blank path, the method returns without changing anything.
                    if (((RallaVik.DMF.Types.SlimListItem)this.recentFile).ActualItem == null)
                    {
                        this.recentFile.EnsureItem();
                    }

                    if (((RallaVik.DMF.Types.SlimListItem)this.recentFile).ActualItem == null || System.String.IsNullOrWhiteSpace(((RallaVik.DMF.Types.SlimListItem)this.recentFile).ActualItem.FullFilePath))
                    {
                        DMFUtilities.Trace.WriteWarning("RecentFile.ActualItem is null. Cannot add recent item.");
                        return;
                    }

                    urlState.recentFileUrl = ((RallaVik.DMF.Types.SlimListItem)recentFile).ActualItem.FullFilePath;
                    RallaVik.DMF.WPFExtensions.Models.RecentRootVM recents = service.GetRecents();
                    urlState.recentFilesVM = recents.GetRecentFilesVM();
                    RallaVik.DMF.WPFExtensions.Models.RecentLocationsVM recentLocationsVM = recents.GetRecentLocationsVM();
                    // An entry matches when either its ActualItem path or its own FullFilePath
                    // equals the file's URL, ignoring case.
                    if (urlState.recentFilesVM.RecentFiles.Count(urlState.MatchesRecentFileUrl) == 0)
                    {
                        // An LCID of 0 means no server culture, so the "Last Used" text is left as
                        // it was; otherwise the date is formatted in the server's culture.
                        if (((RallaVik.DMF.Types.SlimListItem)recentFile).ActualItem.ServerLCID != 0)
                        {
                            recentFile.RecentFields["Last Used"].Value = recentFile.LastAccessed.ToString(new System.Globalization.CultureInfo(((RallaVik.DMF.Types.SlimListItem)recentFile).ActualItem.ServerLCID));
                        }

                        recentFile.NeedsUpdate = true; // this flag will ensure we refetch recent file list when UI is loaded
                        // New files go to the top of the list, so the oldest entries drift to the
                        // end where trimming removes them.
                        urlState.recentFilesVM.RecentFiles.Insert(0, recentFile);
                        // Update recent items cache
                        service.UpdateCache("Recents", recents);
                        // Looks for an existing list, folder or document set location whose
                        // decoded, upper-cased path equals the file's container path.
                        if (recentLocationsVM.RecentLocations.Count(this.locationFilter ?? (this.locationFilter = new System.Func<RallaVik.DMF.WPFExtensions.Models.TreeItemVM, bool>(IsContainerLocation))) == 0)
                        {
                            // Takes the last segment of the folder URL. For "/sites/a/Shared
                            // Documents/" the trimmed copy's last '/' is at the start of "/Shared
                            // Documents", the Substring of the untrimmed URL is "/Shared
                            // Documents/", and the Trim below gives "Shared Documents".
                            string folder = (((RallaVik.DMF.Types.SlimListItem)recentFile).ActualItem as RallaVik.DMF.Types.SPFileItem).ServerRelativeFolderUrl.Substring((((RallaVik.DMF.Types.SlimListItem)recentFile).ActualItem as RallaVik.DMF.Types.SPFileItem).ServerRelativeFolderUrl.TrimEnd(new char[] { '/' }).LastIndexOf('/'));
                            // The first server with the same scheme and authority as the file's
                            // WebAppURL is passed; with none, FirstOrDefault passes null.
                            System.Collections.Generic.IEnumerable<RallaVik.DMF.ServiceTypes.Server> servers = service.GetServers().Where(this.serverFilter ?? (this.serverFilter = new System.Func<RallaVik.DMF.ServiceTypes.Server, bool>(IsRecentFileServer)));
                            service.AddRecentLocation(((RallaVik.DMF.Types.SlimListItem)recentFile).ActualItem.ContainerPath, ((RallaVik.DMF.Types.SlimListItem)recentFile).ActualItem.SitePath, ((RallaVik.DMF.Types.SlimListItem)recentFile).ActualItem.RootServerURL, recentFile.LastAccessed, folder.Trim(new char[] {
                                        '/'}), servers.FirstOrDefault(), null);
                        }
                        else
                        {
                            // With a location already present, only its last-accessed time is
                            // refreshed.
                            service.UpdateRecentLocation(((RallaVik.DMF.Types.SlimListItem)recentFile).ActualItem.ContainerPath, recentFile.LastAccessed, ((RallaVik.DMF.Types.SlimListItem)recentFile).ActualItem.SitePath);
                        }

                        RallaVik.DMF.LocalService.Service.LocalDMFService.ProcessCallbacks<RallaVik.DMF.ServiceTypes.ServiceContracts.IMessageCallbacks>(RallaVik.DMF.LocalService.Service.LocalDMFService.LocalServiceCallbackSubscribers, this.newRecentFileCallback ?? (this.newRecentFileCallback = new System.Action<RallaVik.DMF.ServiceTypes.ServiceContracts.IMessageCallbacks>(PublishNewRecentFile)));
                    }
                    else
                    {
                        ExistingRecentFileState existingState = new ExistingRecentFileState();
                        // The same URL predicate that found a match above is reused, so this is
                        // non-null here.
                        existingState.existingRecentFile = urlState.recentFilesVM.RecentFiles.FirstOrDefault(urlState.MatchesRecentFileUrl);
                        existingState.existingRecentFile.LastAccessed = System.DateTime.Now;
                        // Here an LCID of 0 falls back to the default ToString() culture, so the
                        // text is always rewritten.
                        existingState.existingRecentFile.RecentFields["Last Used"].Value = ((RallaVik.DMF.Types.FileListItem)existingState.existingRecentFile).ServerLCID == 0 ? existingState.existingRecentFile.LastAccessed.ToString() : existingState.existingRecentFile.LastAccessed.ToString(new System.Globalization.CultureInfo(((RallaVik.DMF.Types.FileListItem)existingState.existingRecentFile).ServerLCID));
                        // Re-adding a file under the other access kind marks it as both; the same
                        // kind, or an existing both, leaves AccessType unchanged.
                        if ((existingState.existingRecentFile.AccessType == RallaVik.DMF.Types.AccessTypes.recent && recentFile.AccessType == RallaVik.DMF.Types.AccessTypes.favourite) || (existingState.existingRecentFile.AccessType == RallaVik.DMF.Types.AccessTypes.favourite && recentFile.AccessType == RallaVik.DMF.Types.AccessTypes.recent))
                        {
                            existingState.existingRecentFile.AccessType = RallaVik.DMF.Types.AccessTypes.both;
                        }

                        // Subscribers get a delete followed by a new taskbar entry for the same
                        // item, so the updated entry is re-published.
                        RallaVik.DMF.LocalService.Service.LocalDMFService.ProcessCallbacks<RallaVik.DMF.ServiceTypes.ServiceContracts.IMessageCallbacks>(RallaVik.DMF.LocalService.Service.LocalDMFService.LocalServiceCallbackSubscribers, new System.Action<RallaVik.DMF.ServiceTypes.ServiceContracts.IMessageCallbacks>(existingState.PublishExistingRecentFile));
                    }

                    int maxRecentFiles = DMFUtilities.DMFSettings.Current.MaximumRecentFiles.Value;
                    // Each pass removes one entry until the count reaches the limit; with a limit
                    // of 10 and 12 entries, two passes run.
                    while (urlState.recentFilesVM.RecentFiles.Count > maxRecentFiles)
                    {
                        DeletedRecentFileState deletedState = new DeletedRecentFileState();
                        // The filter reads Last() on every call, so after a removal it follows the
                        // new tail and the cached delegate stays valid across passes.
                        deletedState.deletedRecentFile = urlState.recentFilesVM.RecentFiles.FirstOrDefault(urlState.lastFileFilter ?? (urlState.lastFileFilter = new System.Func<RallaVik.DMF.Types.RecentFileItem, bool>(urlState.MatchesLastRecentFile)));
                        urlState.recentFilesVM.RecentFiles.Remove(deletedState.deletedRecentFile);
                        // Counted after the removal, so 0 means no remaining entry uses the
                        // deleted file's container and its location can go too.
                        int folderCount = urlState.recentFilesVM.RecentFiles.Where(deletedState.SharesContainer).Count();
                        RallaVik.DMF.WPFExtensions.Models.TreeItemVM folder = recentLocationsVM.RecentLocations.FirstOrDefault(deletedState.MatchesContainerPath);
                        if (folderCount == 0 && folder != null)
                            service.DeleteRecentLocation(folder);
                        RallaVik.DMF.LocalService.Service.LocalDMFService.ProcessCallbacks<RallaVik.DMF.ServiceTypes.ServiceContracts.IMessageCallbacks>(RallaVik.DMF.LocalService.Service.LocalDMFService.LocalServiceCallbackSubscribers, new System.Action<RallaVik.DMF.ServiceTypes.ServiceContracts.IMessageCallbacks>(deletedState.PublishDeletedRecentFile));
                    }

                    // Saved only after the add or update, notifications and trimming have all
                    // finished.
                    RallaVik.DMF.LocalService.Service.LocalDMFService.SaveRecents(recents, true, true);
                }
                catch (System.Exception ex)
                {
                    // The null-conditional chain keeps logging from throwing again when ActualItem
                    // is missing.
                    DMFUtilities.Trace.WriteError("Error adding Recent Files item for " + ((RallaVik.DMF.Types.SlimListItem)recentFile)?.ActualItem?.FileName + " on location " + ((RallaVik.DMF.Types.SlimListItem)recentFile)?.ActualItem?.FullFilePath + ". " + ex.ToString());
                }
            }

            /// <summary>
            /// Matches only list, folder and document-set nodes by exact runtime type; paths are
            /// URL-decoded and upper-cased on both sides.
            /// </summary>
            internal bool IsContainerLocation(RallaVik.DMF.WPFExtensions.Models.TreeItemVM item)
            {
                return new[] { typeof(RallaVik.DMF.WPFExtensions.Models.ListVM), typeof(RallaVik.DMF.WPFExtensions.Models.FolderVM), typeof(RallaVik.DMF.WPFExtensions.Models.DocumentSetVM) }.Contains(item.GetType()) &&
                       System.Web.HttpUtility.UrlDecode(item.Path).ToUpper() == System.Web.HttpUtility.UrlDecode(((RallaVik.DMF.Types.SlimListItem)recentFile).ActualItem.ContainerPath).ToUpper();
            }

            /// <summary>
            /// Used as the server filter for choosing the server passed to AddRecentLocation.
            /// </summary>
            internal bool IsRecentFileServer(RallaVik.DMF.ServiceTypes.Server srv)
            {
                // Compares authorities in lower case. A Uri is built from WebAppURL only when it is
                // not blank, so a file without one matches no server.
                return !string.IsNullOrWhiteSpace(((RallaVik.DMF.Types.FileListItem)recentFile).WebAppURL) && srv.path.GetLeftPart(System.UriPartial.Authority).ToLowerInvariant() == new System.Uri(((RallaVik.DMF.Types.FileListItem)recentFile).WebAppURL).GetLeftPart(System.UriPartial.Authority).ToLowerInvariant();
            }

            /// <summary>
            /// Sends the new entry as a one-item list and also as a taskbar entry.
            /// </summary>
            internal void PublishNewRecentFile(RallaVik.DMF.ServiceTypes.ServiceContracts.IMessageCallbacks callback)
            {
                callback.PublishNewRecentFiles(new System.Collections.Generic.List<RallaVik.DMF.Types.RecentFileItem>() {
                            recentFile});
                callback.PublishNewRecentFileTaskbar(recentFile);
            }
        }

        private sealed class RecentFileUrlState
        {
            public string recentFileUrl;
            public RallaVik.DMF.WPFExtensions.Models.RecentFilesVM recentFilesVM;
            public System.Func<RallaVik.DMF.Types.RecentFileItem, bool> lastFileFilter;
            /// <summary>
            /// a may be null; both the ActualItem path and the entry's own path are tried, each
            /// ignoring case.
            /// </summary>
            internal bool MatchesRecentFileUrl(RallaVik.DMF.Types.RecentFileItem a)
            {
                return (recentFileUrl.Equals(a != null ? ((RallaVik.DMF.Types.SlimListItem)a).ActualItem?.FullFilePath : null, System.StringComparison.OrdinalIgnoreCase) || recentFileUrl.Equals(((RallaVik.DMF.Types.FileListItem)a)?.FullFilePath, System.StringComparison.OrdinalIgnoreCase));
            }

            internal bool MatchesLastRecentFile(RallaVik.DMF.Types.RecentFileItem r)
            {
                // Ordinal, case-sensitive equality with the path of the list's current last entry,
                // read afresh on each call.
                return ((RallaVik.DMF.Types.FileListItem)r).FullFilePath == ((RallaVik.DMF.Types.FileListItem)recentFilesVM.RecentFiles.Last()).FullFilePath;
            }
        }

        /// <summary>
        /// Holds the refreshed entry for the callback that re-publishes it to the taskbar.
        /// </summary>
        private sealed class ExistingRecentFileState
        {
            public RallaVik.DMF.Types.RecentFileItem existingRecentFile;
            internal void PublishExistingRecentFile(RallaVik.DMF.ServiceTypes.ServiceContracts.IMessageCallbacks callback)
            {
                callback.PublishDeleteRecentFileTaskbar(existingRecentFile);
                callback.PublishNewRecentFileTaskbar(existingRecentFile);
            }
        }

        /// <summary>
        /// Holds the trimmed entry for the predicates and callback used during one trimming pass.
        /// </summary>
        private sealed class DeletedRecentFileState
        {
            public RallaVik.DMF.Types.RecentFileItem deletedRecentFile;
            internal bool SharesContainer(RallaVik.DMF.Types.RecentFileItem item)
            {
                // Exact, case-sensitive container comparison between an entry and the trimmed one.
                return ((RallaVik.DMF.Types.FileListItem)item).ContainerPath == ((RallaVik.DMF.Types.FileListItem)deletedRecentFile).ContainerPath;
            }

            internal bool MatchesContainerPath(RallaVik.DMF.WPFExtensions.Models.TreeItemVM item)
            {
                // Only "%20" is decoded on both sides; other escapes must match exactly for the
                // location to be found.
                return item.Path.Replace("%20", " ") == ((RallaVik.DMF.Types.FileListItem)deletedRecentFile).ContainerPath.Replace("%20", " ");
            }

            internal void PublishDeletedRecentFile(RallaVik.DMF.ServiceTypes.ServiceContracts.IMessageCallbacks callback)
            {
                callback.PublishDeleteRecentFile(deletedRecentFile);
            }
        }

        private sealed partial class FavouriteRecentFileState
        {
            /// <summary>
            /// Like the other state classes, service and actualItem must be set before
            /// AddFavouriteAsync runs.
            /// </summary>
            public RallaVik.DMF.LocalService.Service.LocalDMFService service;
            public RallaVik.DMF.Types.SPFileItem actualItem;
            /// <summary>
            /// Starts null and is filled by the first lookup, then reused for the lookup that picks
            /// what subscribers receive.
            /// </summary>
            public System.Func<RallaVik.DMF.Types.RecentFileItem, bool> uniqueIdFilter;

            /// <summary>
            /// Inserts or merges a favourite entry, matching on UniqueID. Notifying subscribers and
            /// saving happen only when no exception was caught and no early return happened.
            /// </summary>
            internal async System.Threading.Tasks.Task AddFavouriteAsync()
            {
                RallaVik.DMF.Cache.SPFileItemCache fileCache = service.cache<RallaVik.DMF.Cache.SPFileItemCache>();
                RallaVik.DMF.WPFExtensions.Models.RecentRootVM recentRootVM = this.service.GetRecents();
                RallaVik.DMF.WPFExtensions.Models.RecentFilesVM recentFilesVM = recentRootVM.GetRecentFilesVM();
                try
                {
                    // UniqueIDs are compared lower-cased with braces trimmed, so "{ABC-1}" and
                    // "abc-1" both become "abc-1".
                    RallaVik.DMF.Types.RecentFileItem existingRecentFile = recentFilesVM.RecentFiles.FirstOrDefault(this.uniqueIdFilter ?? (this.uniqueIdFilter = new System.Func<RallaVik.DMF.Types.RecentFileItem, bool>(MatchesUniqueId)));
                    RallaVik.DMF.Types.RecentFileItem recentFile = actualItem as RallaVik.DMF.Types.RecentFileItem;
                    if (recentFile == null)
                    {
                        if (existingRecentFile == null)
                        {
                            // With no existing entry, the file is looked up in the file cache
                            // under its container path; a cache miss skips the favourite entirely.
                            RallaVik.DMF.Types.SPFileItem cachedItem = fileCache.FileItems(((RallaVik.DMF.Types.FileListItem)actualItem).ContainerPath).FirstOrDefault(it => ((RallaVik.DMF.Types.FileListItem)it).UniqueID.ToLowerInvariant().Trim(new char[] { '{' }).Trim(new char[] { '}' }) == ((RallaVik.DMF.Types.FileListItem)actualItem).UniqueID.ToLowerInvariant().Trim(new char[] { '{' }).Trim(new char[] { '}' }));
                            if (cachedItem != null)
                            {
                                recentFile = new RallaVik.DMF.Types.RecentFileItem(cachedItem, RallaVik.DMF.Types.AccessTypes.favourite, this.service.GetFavLastAccessed(actualItem));
                            }
                            else
                            {
                                DMFUtilities.Trace.WriteVerbose("Favourite item could not be found, skipping.");
                                return;
                            }
                        }
                        else
                        {
                            // With an existing entry, the passed item is wrapped directly without
                            // consulting the cache.
                            recentFile = new RallaVik.DMF.Types.RecentFileItem((RallaVik.DMF.Types.SPFileItem)actualItem, RallaVik.DMF.Types.AccessTypes.favourite, this.service.GetFavLastAccessed((RallaVik.DMF.Types.SPFileItem)actualItem));
                        }
                    }

                    if (existingRecentFile == null)
                    {
                    // A new favourite goes to the top of the list.
                    recentFilesVM.RecentFiles.Insert(0, recentFile);
                }
                else
                {
                        // The existing entry's last-access time and "Last Used" text are kept, so
                        // marking a favourite does not count as opening the file.
                        recentFile.LastAccessed = existingRecentFile.LastAccessed;
                        recentFile.RecentFields["Last Used"].Value = existingRecentFile.RecentFields["Last Used"].Value;
                        // An entry that was recent or both becomes both; one that was only a
                        // favourite stays favourite.
                        if (existingRecentFile.AccessType == RallaVik.DMF.Types.AccessTypes.recent || existingRecentFile.AccessType == RallaVik.DMF.Types.AccessTypes.both)
                        {
                            recentFile.AccessType = RallaVik.DMF.Types.AccessTypes.both;
                        }
                        else
                        {
                            recentFile.AccessType = RallaVik.DMF.Types.AccessTypes.favourite;
                        }

                        // The updated entry takes the existing one's place in the list.
                        recentFilesVM.RecentFiles[recentFilesVM.RecentFiles.IndexOf(existingRecentFile)] = recentFile;
                    }
                }
                catch (System.NullReferenceException nex)
                {
                    // Null references are logged as warnings and other exceptions as errors; both
                    // return before notifying or saving.
                    DMFUtilities.Trace.WriteWarning("Error modifying existing recent item for favourite " + ((RallaVik.DMF.Types.SlimListItem)this.actualItem)?.ActualItem?.FileName + " on location " + ((RallaVik.DMF.Types.SlimListItem)this.actualItem)?.ActualItem?.FullFilePath + ". " + nex.ToString());
                    return;
                }
                catch (System.Exception ex)
                {
                    DMFUtilities.Trace.WriteError("Error modifying existing recent item for favourite " + ((RallaVik.DMF.Types.SlimListItem)this.actualItem)?.ActualItem?.FileName + " on location " + ((RallaVik.DMF.Types.SlimListItem)this.actualItem)?.ActualItem?.FullFilePath + ". " + ex.ToString());
                    return;
                }

                // The entry is looked up again by UniqueID at the time each callback runs, so
                // subscribers get what is now in the list.
                LocalDMFService.ProcessCallbacks<RallaVik.DMF.ServiceTypes.ServiceContracts.IMessageCallbacks>(LocalServiceCallbackSubscribers, callback => callback.PublishNewRecentFileTaskbar(recentFilesVM.RecentFiles.FirstOrDefault(uniqueIdFilter)));
                // Unlike the add paths, this uses SaveRecents' default options.
                LocalDMFService.SaveRecents(recentRootVM);
            }

            internal bool MatchesUniqueId(RallaVik.DMF.Types.RecentFileItem a)
            {
                // Both IDs are lower-cased and stripped of braces, so differences in case or
                // braces alone still match.
                return ((RallaVik.DMF.Types.FileListItem)a).UniqueID.ToLowerInvariant().Trim(new char[] { '{' }).Trim(new char[] { '}' }) == ((RallaVik.DMF.Types.FileListItem)actualItem).UniqueID.ToLowerInvariant().Trim(new char[] { '{' }).Trim(new char[] { '}' });
            }
        }
    }
}
#pragma warning restore 1591
