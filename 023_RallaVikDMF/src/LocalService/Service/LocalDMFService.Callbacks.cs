/*
 * Recent-search and favourite callbacks that update the shared cached lists in LocalServiceCache,
 * tell subscribers through ProcessCallbacks, and then persist. Each call runs its work on Task.Run
 * and holds one static semaphore for the whole body: s_recentsCacheSemaphore for recents and
 * s_favouritesCacheSemaphore for favourites. This keeps the read, edit, cache and persist steps
 * for one list from interleaving. Exceptions are logged and not rethrown, so the returned task
 * still completes normally.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;

using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Search;

using DMFUtilities;

namespace RallaVik.DMF.LocalService.Service
{
    public partial class LocalDMFService : ILocalDMFService, ILocalDMFServiceNoCallBack, IRegistryServices, IRegistryServicesNoCallBack
    {
#region Callback functions
        #region Search related
        private Task LocalServiceCallbackSubscriberPersistRecentSearchCall(SearchVM rec)
        {
            return Task.Run(async () =>
            {
                await s_recentsCacheSemaphore.WaitAsync();
                try
                {
                    // The record is changed in place: its refiner filters are cleared and its
                    // refiners collapsed, so the stored search keeps no filter or expansion state.
                    rec.Mask.RefinerList.ClearRefinerFilters();
                    foreach (Refiner r in rec.Mask.RefinerList.Refiners)
                    {
                        r.IsExpanded = false;
                    }

                    RecentRootVM recents = GetRecents();
                    rec.LastAccessed = DateTime.Now;
                    RecentSearchesVM recentSearches = recents.GetRecentSearchesVM();

                    // An ID match ignores entries whose ID equals the parsed constant, so those
                    // records are matched only by name and server location below.
                    if (recentSearches.RecentSearches.FirstOrDefault(s => s.ID != Guid.Parse(@"{00000000-0000-0000-0000-000000000000}") && s.ID == rec.ID) == null)
                    {
                        // An older entry with the same name and ServerLocation is replaced by the
                        // new record rather than kept beside it.
                        SearchVM exists = recentSearches.RecentSearches.FirstOrDefault(s => s.Name == rec.Name && s.Mask.ServerLocation == rec.Mask.ServerLocation);
                        if (exists != null)
                        {
                            recentSearches.RecentSearches.Remove(exists);
                        }

                        recentSearches.RecentSearches.Insert(0, rec);
                        int count = DMFSettings.Current.MaximumRecentFiles.Value;
                        // Only items whose exact type is SearchVM are counted and trimmed. Sorting
                        // by LastAccessed descending and taking Last removes the oldest one. For
                        // example, with a limit of 10 and 11 such entries, one pass removes the
                        // oldest entry and publishes its deletion.
                        while (recentSearches.RecentSearches.Count(item => item.GetType() == typeof(SearchVM)) > count)
                        {
                            SearchVM lastSearchRecord = recentSearches.RecentSearches.Where(item => item.GetType() == typeof(SearchVM)).OrderByDescending(item => item.LastAccessed).Last();
                            recentSearches.RecentSearches.Remove(lastSearchRecord);
                            ProcessCallbacks(LocalServiceCallbackSubscribers, callback =>
                                callback.PublishDeleteRecentSearch(lastSearchRecord));
                        }
                    }
                    else
                    // Need to Update existing entry if found
                    {
                        // Only Name and LastAccessed are copied onto the stored entry, which is
                        // then moved to the front. The incoming record itself is not inserted,
                        // although it is still cached as LastSearch and published below.
                        SearchVM toRemove = recentSearches.RecentSearches.FirstOrDefault(s => s.ID == rec.ID);
                        recentSearches.RecentSearches.Remove(toRemove);
                        toRemove.Name = rec.Name;
                        toRemove.LastAccessed = DateTime.Now;
                        recentSearches.RecentSearches.Insert(0, toRemove);
                    }

                    // Both cache entries are set before subscribers are notified and before the
                    // persist calls run.
                    _ = LocalServiceCache.Default.Set("Recents", recents);
                    _ = LocalServiceCache.Default.Set("LastSearch", rec);

                    ProcessCallbacks(LocalServiceCallbackSubscribers, callback =>
                    {
                        callback.PublishNewRecentSearch(rec, rec.LastAccessed);
                    });

                    PersistRecents();
                    PersistLastSearch();
                }
                catch (Exception e)
                {
                    Trace.WriteError("Error adding Recent Search item for " + rec.Name + " on location " + rec.Path + ". " + e.ToString());
                    LocalServiceCache.Default.Remove("Recents"); // Remove from cache to pull original from file
                }
                finally
                {
                    _ = s_recentsCacheSemaphore.Release();
                }
            });
        }

        /// <summary>
        /// Remove relies on the list's equality for SearchVM. If the record is not found, the cache
        /// is still set, subscribers are still notified and the file is still persisted. Unlike the
        /// add path, a failure here leaves the cached recents in place.
        /// </summary>
        private Task DeleteRecentSearchCall(SearchVM rec)
        {
            return Task.Run(async () =>
            {
                await s_recentsCacheSemaphore.WaitAsync();
                try
                {
                    RecentRootVM recents = GetRecents();
                    recents.GetRecentSearchesVM().RecentSearches.Remove(rec);

                    _ = LocalServiceCache.Default.Set("Recents", recents);

                    ProcessCallbacks(LocalServiceCallbackSubscribers, callback =>
                        callback.PublishDeleteRecentSearch(rec));
                    PersistRecents();
                }
                catch (Exception e)
                {
                    Trace.WriteError("Error deleting Recent Search item for " + rec.Name + " on location " + rec.Path + ". " + e.ToString());
                }
                finally
                {
                    _ = s_recentsCacheSemaphore.Release();
                }
            });
        }
        #endregion
        #region Favourite related

        /// <summary>
        /// forceSave lets an empty favourites list be cached and written, so a user who deletes
        /// every favourite still has that change saved.
        /// </summary>
        private Task UpdateFavouritesCall(bool forceSave=false)
        {
            return Task.Run(async () =>
            {
                Trace.WriteInformation(string.Format("{0} called with {1} parameter: '{2}'", "UpdateFavorites", nameof(forceSave), forceSave));
                await s_favouritesCacheSemaphore.WaitAsync();
                try
                {
                    // The skip checks look at favData's first child, which must be a
                    // FavouriteGroupVM with non-null Children.
                    ObservableCollection<TreeItemVM> children = favData?.Children?.FirstOrDefault() is FavouriteGroupVM firstFavChild ? firstFavChild.Children : null;
                    if (children == null)
                    {
                        Trace.WriteInformation("Skipping favorite update as there are no favorite children.");
                        // Returning inside try still runs the finally block, so the semaphore is
                        // released on both skip paths.
                        return;
                    }
                    if (!children.Any() && !forceSave)
                    {
                        Trace.WriteInformation("Skipping favorite update as there are no favorites and forceSave is false.");
                        return;
                    }
                    // The reorder targets the first child flagged IsRootNode, which need not be
                    // the same child checked above. If no child has that flag, the data is cached
                    // unordered.
                    FavouriteGroupVM tempData = favData.Children.FirstOrDefault(a => a is FavouriteGroupVM g && g.IsRootNode) as FavouriteGroupVM;
                    if (tempData != null)
                    {
                        recurseFavouriteGroupVMOrder(tempData);
                    }

                    _ = LocalServiceCache.Default.Set("SyncedFavorites", favData);

                    PersistCachedFavoritesToFile();
                }
                catch(Exception ex)
                {
                    Trace.WriteError(ex.ToString());
                }
                finally
                {
                    _ = s_favouritesCacheSemaphore.Release();
                }
            });
        }
        #endregion
#endregion
    }
}
