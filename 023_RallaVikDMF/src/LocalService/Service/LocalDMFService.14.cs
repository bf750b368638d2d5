/*
 * Relays tray-app notifications, keeps recents, favourites and the last search in step across the
 * local service cache, the registry and the tray app, and wraps SharePoint lookups for sharing
 * links, metadata, document subtype, icon and document ID. Most publish methods build a delegate
 * for IMessageCallbacks or IRegistryCallbacks and pass it to SafeInvokeCallbacks, sometimes with a
 * label, after first updating local state. SharePoint lookups hand a fetch delegate to a Try*
 * method on LocalServiceApplication.Current.Context, and each HTTP result class (HTTP200, HTTP403,
 * HTTP500 and so on) is logged and mapped to a value or null. All members share the state held on
 * LocalServiceApplication.Current, and several block on asynchronous work through .Result or
 * .Wait().
 */
using System;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.ServiceModel;
using System.Text;
using System.Xml;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using DMFUtilities;
using Stopwatch = DMFUtilities.Stopwatch;
using Task = System.Threading.Tasks.Task;
using Timer = System.Timers.Timer;
using System.ServiceModel.Web;
using RallaVik.DMF.Utilities.Rest.Retry;
using System.Net.Http;
using Newtonsoft.Json;
using System.Collections.Generic;
using RallaVik.DMF.ServiceTypes.Lists;
using StatusName = RallaVik.DMF.LocalService.Service.StatusManager.Name;
using StatusState = RallaVik.DMF.LocalService.Service.StatusManager.State;
using Exception = System.Exception;
using HttpStatusCode = System.Net.HttpStatusCode;
using System.Threading;
using Microsoft.SharePoint.Client;
using ClientContext = Microsoft.SharePoint.Client.ClientContext;
using Microsoft.SharePoint.Client.Taxonomy;
using System.Xml.XPath;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Cache;
using Error = DMFUtilities.MessageReporting.Error;
using RallaVik.LocalService.Cache;
using WpfSearchVM = RallaVik.DMF.WPFExtensions.Models.SearchVM;
using RallaVik.DMF.ServiceTypes.Ribbon;
using RallaVik.DMF.ServiceTypes.Rest.Sharing;
using RallaVik.DMF.Types;
using RallaVik.DMF.Utilities;
using WpfRecentRootVM = RallaVik.DMF.WPFExtensions.Models.RecentRootVM;
using WpfTreeItemVM = RallaVik.DMF.WPFExtensions.Models.TreeItemVM;
using WpfRecentTreeItemVM = RallaVik.DMF.WPFExtensions.Models.RecentTreeItemVM;
using WpfFavouriteGroupVM = RallaVik.DMF.WPFExtensions.Models.FavouriteGroupVM;
using WpfFavouriteRootVM = RallaVik.DMF.WPFExtensions.Models.FavouriteRootVM;
using WpfRecentFilesVM = RallaVik.DMF.WPFExtensions.Models.RecentFilesVM;
using WpfRecentSearchesVM = RallaVik.DMF.WPFExtensions.Models.RecentSearchesVM;
using WpfSharedGroupVM = RallaVik.DMF.WPFExtensions.Models.SharedGroupVM;
using WpfSharedFilesVM = RallaVik.DMF.WPFExtensions.Models.SharedFilesVM;
using WpfSearchRootVM = RallaVik.DMF.WPFExtensions.Models.SearchRootVM;
using WpfRecentSearchVM = RallaVik.DMF.WPFExtensions.Models.RecentSearchVM;
using WpfSharedRecentSearchesVM = RallaVik.DMF.WPFExtensions.Models.SharedRecentSearchesVM;
using WpfSavedSearchesVM = RallaVik.DMF.WPFExtensions.Models.SavedSearchesVM;
using WpfSavedSearchVM = RallaVik.DMF.WPFExtensions.Models.SavedSearchVM;
using WpfSharedSavedSearchesVM = RallaVik.DMF.WPFExtensions.Models.SharedSavedSearchesVM;
using WpfSharedSavedSearchVM = RallaVik.DMF.WPFExtensions.Models.SharedSavedSearchVM;
using WpfSavedSearchItem = RallaVik.DMF.WPFExtensions.Models.SavedSearchItem;
using WpfSavedSearchItems = RallaVik.DMF.WPFExtensions.Models.SavedSearchItems;
using WpfSavedRootVM = RallaVik.DMF.WPFExtensions.Models.SavedRootVM;
using RallaVik.DMF.Providers;
using RallaVik.DMF.SharePoint;
using RallaVik.DMF.ServiceTypes.DocumentGeneration;
using RallaVik.DMF.Outlook.Rules;
using RallaVik.DMF.Services.ReturnValues;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Search;
using RallaVik.SharePoint.Types.DocumentGeneration;
using RallaVik.SharePoint.WebServices.DMF;
using z = System.Collections.Generic.KeyValuePair<char, int>;
using RallaVik.SharePoint.Types;
using Newtonsoft.Json.Linq;
using mvSite = RallaVik.SharePoint.WebServices.DMF.Site;
using miveRenSite = RallaVik.DMF.SharePointArtifacts.miveRenSite;
using Rest = RallaVik.DMF.ServiceTypes.Rest;


namespace RallaVik.DMF.LocalService.Service
{
    public partial class LocalDMFService : ILocalDMFService, ILocalDMFServiceNoCallBack, IRegistryServices, IRegistryServicesNoCallBack
    {
        #region Actions

        #region IMessageCallbacks Actions

        /// <summary>
        /// Called by the work thread to reload recents that the work thread has just freshed.
        /// </summary>
        private void PublishLoadRecentsOnRunning()
        {
            // Any failure in the cache lookup, the tray-app fallback, the registry rename or the
            // callback dispatch is caught and traced here, so the calling work thread sees no
            // exception.
            try
            {
                // The "Recents" cache key is shared with GetRecentsFromRegistry. The as cast gives
                // null both when the entry is missing and when it holds another type, and both
                // cases take the fallback below.
                var recents = LocalServiceCache.Default.Get("Recents") as WpfRecentRootVM;

                DMFUtilities.Trace.WriteInformation(recents == null
                    ? "Recents is not in cache. Attempting to get Recents."
                    : $"Recents is in cache. Sending recents");

                //This should never happen because worker thread is already running but jut in case
                if (recents == null)
                {
                    // Fallback path: the recents are loaded through the tray app when the cache
                    // has none.
                    recents = LocalServiceApplication.Current.TrayApp.GetRecents();

                    if (recents == null)
                    {
                        DMFUtilities.Trace.WriteWarning($"TrayApp.GetRecents() returned null. Cannot load Recents.");
                        // With no recents from either source, nothing is published to the clients.
                        return;
                    }

                    // The registry rename happens only after a fallback load succeeds. A cache hit
                    // skips it, and GetRecentsFromRegistry follows the same rule.
                    DMFRegistryInterface.RenameRegistryKey("RecentFiles", "RecentFiles_OLD");
                }

                // The closure captures one recents object, so every callback receives the same
                // instance.
                Action<IMessageCallbacks> messageCallbacks = callback => callback.PublishLoadRecentsInTrayApp(recents);

                SafeInvokeCallbacks(messageCallbacks);
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError($"{this} - Exception loading recents.", e);
            }
        }

        public void PublishLoadSearchesInTrayApp(SearchRootVM searches)
        {
            // Forwards the search tree to each callback unchanged. No local state is touched.
            Action<IMessageCallbacks> messageCallbacks = callback => callback.PublishLoadSearchesInTrayApp(searches);

            SafeInvokeCallbacks(messageCallbacks);
        }

        public void PublishDeleteRecentFile(RecentFileItem deletedRecentFile)
        {
            // Make sure LocalService RecentWatcher won't pick it up as an external change
            var recent = LocalServiceApplication.Current.TrayApp.GetRecents().RecentFiles.SingleOrDefault(r => r.FullFilePath == deletedRecentFile.FullFilePath);

            // Matching uses an exact, case-sensitive comparison of FullFilePath. SingleOrDefault
            // throws InvalidOperationException if two recent files share that path, and the
            // catch-free method lets it propagate.
            if (recent != null)
            {
                DMFUtilities.Trace.WriteInformation("Deleted report file is new file");
                // Access is reported only for a recent file the tray app already holds. An
                // unmatched path skips this step but still reaches the registry write and the
                // broadcast.
                LocalServiceApplication.Current.TrayApp.ReportRecentFileAccess(recent, true);
            }

            // The registry write comes before the broadcast, so it runs whether or not a matching
            // recent file was found.
            LocalServiceApplication.Current.TrayApp.UpdateRecentFilesToRegistry();

            Action<IMessageCallbacks> messageCallbacks = callback => callback.PublishDeleteRecentFile(deletedRecentFile);

            // The string names this dispatch for SafeInvokeCallbacks.
            SafeInvokeCallbacks(messageCallbacks, "Publish delete recent file");
        }

        public void PublishDeleteRecentSearch(WpfSearchVM item)
        {
            // Forwards the deleted search to each callback. No cache or registry state is updated
            // here.
            Action<IMessageCallbacks> messageCallbacks = callback => callback.PublishDeleteRecentSearch(item);

            SafeInvokeCallbacks(messageCallbacks, "Publish delete recent search");
        }

        /// <summary>
        /// Publish NewRecentLocation message that service have reported
        /// </summary>
        /// <param name="treeItemVM"></param>
        public void PublishNewRecentLocation(WpfRecentTreeItemVM treeItemVM)
        {
            // Make sure LocalService RecentWatcher won't pick it up as an external change
            var path = treeItemVM.Path;
            // Both paths are URL-decoded and upper-cased before they are compared. For example,
            // "My%20Docs" and "my docs" both become "MY DOCS" and match. SingleOrDefault throws if
            // two stored locations match after this normalisation.
            var recentLocation = LocalServiceApplication.Current.TrayApp.GetRecents().RecentLocations.SingleOrDefault(i => System.Web.HttpUtility.UrlDecode(i.Path).ToUpper() == System.Web.HttpUtility.UrlDecode(path).ToUpper());

            if (recentLocation != null)
            {
                DMFUtilities.Trace.WriteInformation("Reported location is new");
                // The tray app's own entry is reported, not the incoming treeItemVM.
                LocalServiceApplication.Current.TrayApp.ReportRecentLocationAccess(recentLocation, true);
            }

            // Clients receive the original treeItemVM, not the stored location matched above.
            Action<IMessageCallbacks> messageCallbacks = callback => callback.PublishNewRecentLocation(treeItemVM);

            SafeInvokeCallbacks(messageCallbacks, "Report Location");
        }

        public async Task PublishNewRecentSearch(WpfSearchVM rec)
        {
            // First lookup is by ID. Entries whose ID is the all-zero GUID parsed here are
            // excluded, so two searches that both lack an ID never match each other.
            var recentSearch = LocalServiceApplication.Current.TrayApp.GetRecents().RecentSearches.SingleOrDefault(s => s.ID != Guid.Parse("{00000000-0000-0000-0000-000000000000}") && s.ID == rec.ID);

            if (recentSearch == null)
            {
                // Second lookup, used only when no ID matched: an entry with the same Name and the
                // same Mask.ServerLocation.
                recentSearch = LocalServiceApplication.Current.TrayApp.GetRecents().RecentSearches.SingleOrDefault(s => s.Name == rec.Name && s.Mask.ServerLocation == rec.Mask.ServerLocation);
                // When the name and location match hits an entry with the all-zero ID, the
                // incoming rec gets a fresh GUID. The stored entry keeps its ID, but clients
                // receive the new one.
                if (recentSearch != null && recentSearch.ID == Guid.Parse("{00000000-0000-0000-0000-000000000000}"))
                {
                    rec.ID = Guid.NewGuid();
                }
            }

            if (recentSearch != null)
            {
                DMFUtilities.Trace.WriteInformation("Reported location is new");
                // The report is awaited, so clients are notified only after the tray app has
                // recorded the access.
                await LocalServiceApplication.Current.TrayApp.ReportRecentSearchAccessAsync(recentSearch, true);
            }

            // rec.LastAccessed is passed along with the search, so clients receive the access time
            // carried by the incoming item.
            Action<IMessageCallbacks> messageCallbacks = callback => callback.PublishNewRecentSearch(rec, rec.LastAccessed);
            SafeInvokeCallbacks(messageCallbacks, "Publish new recent search");
        }

        /// <summary>
        /// Publish an event that a location has been deleted
        /// </summary>
        /// <param name="recentLocationToDelete"></param>
        public void PublishDeleteRecentLocation(WpfRecentTreeItemVM recentLocationToDelete)
        {
            // Forwards the deleted location. Unlike PublishNewRecentLocation, it makes no tray-app
            // or registry call first.
            Action<IMessageCallbacks> messageCallbacks = callback => callback.PublishDeleteRecentLocation(recentLocationToDelete);

            SafeInvokeCallbacks(messageCallbacks, "Publish delete recent location");
        }

        public void PublishClearLastSearch()
        {
            // Reads the last search synchronously before the background task starts, so the task
            // works on whatever object was cached at this moment.
            var rec = LocalServiceCache.Default.Get("LastSearch") as WpfSearchVM;

            // The reset runs on a task that is not awaited. The callbacks below can therefore go
            // out before the cache is rewritten and persisted. A null cache entry makes the task
            // fail, and that failure is only traced.
            Task.Factory.StartNew(() =>
            {
                try
                {
                    // Refiner filters are cleared and every refiner is collapsed before the object
                    // is written back under the same "LastSearch" key.
                    rec.Mask.RefinerList.ClearRefinerFilters();
                    foreach (var refiner in rec.Mask.RefinerList.Refiners)
                        refiner.IsExpanded = false;

                    LocalServiceCache.Default.Set("LastSearch", rec, null);
                    // The static persist runs after the Set, so it sees the cleared search.
                    LocalDMFService.PersistLastSearch();
                }
                catch (Exception e)
                {
                    DMFUtilities.Trace.WriteError(e);
                }
            });

            Action<IMessageCallbacks> messageCallbacks = callback => callback.PublishClearLastSearch();

            // No label is passed, unlike most other publish calls here.
            SafeInvokeCallbacks(messageCallbacks);
        }


        private async Task SubmitFavouritesToQueue(GlobalDMFTaskQueue.Task taskToSubmit = null)
        {
            var context = LocalServiceApplication.Current.Context as LocalDMFContext;
            // The queue is looked up or created for the current LocalDMFContext, so submissions
            // from this class share one queue per context.
            var queue = GlobalDMFTaskQueue.CreateOrRetrieveTaskQueue(context);

            // A caller-supplied task takes precedence. With none, the default task saves the
            // user's favourites with asAdmin set to true. The await covers the submission, not
            // necessarily the task's completion.
            await queue.SubmitTask(taskToSubmit ?? (() => Task.Factory.StartNew(() =>
            {
                LocalServiceApplication.Current.TrayApp.SaveFavouritesForUser(asAdmin: true);
            })));
        }

        /// <summary>
        /// Publish Favorites added or edited
        /// </summary>
        /// <returns></returns>
        public async Task PublishFavouritesAdded()
        {
            // Make sure LocalService cache is up to date with this change
            await LocalServiceApplication.Current.TrayApp.LoadFavoritesCacheAsync();

            // The favourites cache reload is awaited first, so the service's cache reflects the
            // change before clients hear of it.
            Action<IMessageCallbacks> messageCallbacks = callback => callback.PublishFavouritesAdded();

            SafeInvokeCallbacks(messageCallbacks, "Publish favorites added");
        }

        public void PublishNewRecentSearchName(WpfTreeItemVM rec)
        {
            // Forwards the renamed search item to each callback.
            Action<IMessageCallbacks> messageCallbacks = callback => callback.PublishNewRecentSearchName(rec);

            SafeInvokeCallbacks(messageCallbacks, "Publish new recent search name");
        }

        public bool PublishRefreshFavourite()
        {
            try
            {
                var workThread = LocalServiceApplication.Current.WorkThread;
                // While the work thread is running, this only raises its exit flag and returns
                // true. No callback is sent and nothing is logged on that path.
                if (workThread != null && workThread.IsRunning)
                {
                    LocalServiceApplication.Current.WorkThread.ShouldExitWorkThread = true;
                    return true;
                }

                // Broadcast happens only when no work thread is running.
                Action<IMessageCallbacks> messageCallbacks = callback => callback.PublishRefreshFavourite();
                SafeInvokeCallbacks(messageCallbacks);

                // WMI query for Win32_ComputerSystem instances. Each instance's Name property is
                // written to the trace, so the log records which machine asked for the refresh.
                var m = new System.Management.ManagementClass("Win32_ComputerSystem").GetInstances();
                foreach (var rec in m)
                {
                    DMFUtilities.Trace.WriteEvent($"Request to refresh favorites: {rec?.Properties["Name"].Value} ");
                }
                // Returns true after a broadcast. False comes only from an exception caught below,
                // including a failing WMI query.
                return true;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError("Error in publish refresh favourite", ex);

                return false;
            }
        }

        #endregion IMessageCallbacks Actions

        #region Service Actions

        /// <summary>
        /// Replace all favorites names and group ownership in registry 
        /// </summary>
        /// <param name="rootItem"></param>
        public void SaveEditedFavorites(WpfFavouriteRootVM rootItem)
        {
            // Names and group membership go to the registry before group authorisation runs, so
            // authorisation sees the edited tree.
            LocalServiceApplication.Current.TrayApp.SaveEditedFavoritesToRegistryUsingRootItem(rootItem);
            LocalServiceApplication.Current.TrayApp.AuthoriseEditedGroupsByUsingRootItem(rootItem);

            // Update favorites cache
            var cache = LocalServiceApplication.Current.TrayApp.LoadFavoritesCacheAsync().Result;
            // The favourites cache load on the line above blocks through .Result before any queue
            // work is submitted.
            var context = LocalServiceApplication.Current.Context as LocalDMFContext;
            var queue = GlobalDMFTaskQueue.CreateOrRetrieveTaskQueue(context);

            // Neither queue submission is awaited. The method goes on to notify clients without
            // waiting for the save or the reload.
            queue.SubmitTask(() => Task.Factory.StartNew(() =>
            {
                LocalServiceApplication.Current.TrayApp.SaveFavouritesForUser(asAdmin: true);
            }));

            // A second cache reload is queued after the admin save, in addition to the blocking
            // reload done earlier.
            queue.SubmitTask(() => LocalServiceApplication.Current.TrayApp.LoadFavoritesCacheAsync());

            // Clients receive the same rootItem that was written to the registry.
            Action<IMessageCallbacks> messageCallbacks = callback => callback.SaveEditedFavorites(rootItem);

            SafeInvokeCallbacks(messageCallbacks, "Save edited favorites");
        }

        #endregion Service Actions

        #endregion Actions


        #region Getters

        /// <summary>
        /// Get recents from registry
        /// </summary>
        /// <returns>Recents</returns>
        public WpfRecentRootVM GetRecentsFromRegistry()
        {
            // The cache-first order here matches PublishLoadRecentsOnRunning, so both paths share
            // the "Recents" entry.
            DMFUtilities.Trace.WriteInformation("GetRecentsFromRegistry called");

            //First we loook in the cache
            var recents = LocalServiceCache.Default.Get("Recents") as WpfRecentRootVM;

            if (recents != null)
            {
                DMFUtilities.Trace.WriteInformation("Recents found in cache");
                // A cache hit returns at once. No tray-app call or registry rename is made.
                return recents;
            }

            DMFUtilities.Trace.WriteWarning("Recents is not in cache. Attempting to get Recents.");
            // Fallback load through the tray app when the cache has no recents.
            recents = LocalServiceApplication.Current.TrayApp.GetRecents();

            if (recents == null)
            {
                DMFUtilities.Trace.WriteWarning("TrayApp.GetRecents() returned null. Cannot load Recents.");
                // On a failed load the caller gets a new root from WpfRecentRootVM.CreateNew()
                // instead of null, and the registry key is left as it is.
                return WpfRecentRootVM.CreateNew();
            }

            // The rename runs only after the tray app has returned recents.
            DMFRegistryInterface.RenameRegistryKey("RecentFiles", "RecentFiles_OLD");

            return recents;
        }

        public List<SharingLink> GetSharingInformation(string itemPath)
        {
            // The fetch delegate is handed to the context with origin Scheduled. The delegate
            // ignores its itemId and siteUrl arguments and works from itemPath alone.
            return LocalServiceApplication.Current.Context.TryGetSharingInformation(itemPath, (itemId, siteUrl) =>
            {
                var result = RallaVik.DMF.SharePoint.GetSharingInfo.Invoke(itemPath, LocalServiceApplication.Current.Context as LocalDMFContext);

                // A null result or any of the four listed error classes leads to a null return
                // after logging and reporting. Other non-200 results fall through to the check
                // further down.
                if (result == null || result is HTTP404 || result is HTTP403 || result is HTTP0 || result is HTTP500)
                {
                    // A 403 is logged and reported, then returns early, so it skips the shared
                    // report call below.
                    if (result is HTTP403)
                    {
                        ((result as HTTP403)?.info("Failed to get sharing information. " + "An error has occurred while trying to request item's sharing information", DateTime.Now)).Log("Get Sharing Information", StatusLog.Status.Error);
                        DMFUtilities.MessageReporting.Report(Error.FailedToGetSharingInformation, itemPath);
                        return null;
                    }
                    // A 500 gets its own log entry. Any remaining case in this block is logged as
                    // HTTP0 or HTTP404, whichever cast succeeds.
                    if (result is HTTP500)
                    {
                        ((result as HTTP500)?.info("Failed to get sharing information. " + "An error has occurred while trying to request item's sharing information", DateTime.Now)).Log("Get Sharing Information", StatusLog.Status.Error);
                    }
                    else
                    {
                        ((result as HTTP0)?.info("Failed to get sharing information. " + "An error has occurred while trying to request item's sharing information", DateTime.Now)
                            ?? (result as HTTP404)?.info("Failed to get sharing information. " + "An error has occurred while trying to request item's sharing information", DateTime.Now)).Log("Get Sharing Information", StatusLog.Status.Error);
                    }

                    // A single user-facing report covers the 500, 404, 0 and null cases.
                    DMFUtilities.MessageReporting.Report(Error.FailedToGetSharingInformation, itemPath);
                    return null;
                }

                ((result as HTTP200)?.info("Successfully got sharing information.", DateTime.Now)).Log("Get Sharing Information", StatusLog.Status.Success);


                // For any result that is not HTTP200, such as HTTP400, returnValue is null, so the
                // results check below treats it as a failure.
                var returnValue = result as HTTP200;

                // The payload must be a Rest.Results of LinkInfo. Any other payload type is
                // handled like a failed request.
                var results = returnValue?.Value as Rest.Results<Rest.Sharing.LinkInfo>;
                if (results == null)
                {
                    (result as HTTP400)?.info("Failed to get sharing information. " + "An error has occurred while trying to request item's sharing information", DateTime.Now).Log("Get Sharing Information", StatusLog.Status.Error);

                    // Reached both for non-200 results that got past the first check and for a 200
                    // whose payload has the wrong type. Only an HTTP400 adds a log entry first.
                    DMFUtilities.MessageReporting.Report(Error.FailedToGetSharingInformation, itemPath);
                    return null;
                }

                // Only links whose isInherited is false, that have a non-blank Url and a LinkKind
                // other than Uninitialized become SharingLink objects. MemberNames uses each
                // member's name, or the email when the name is blank, and drops members for whom
                // both are blank.
                var links = results.results?.Where(link => link.isInherited == false && !string.IsNullOrWhiteSpace(link.linkDetails?.Url) && link.linkDetails?.LinkKind != ShareKind.Uninitialized).Select(link => new SharingLink
                {
                    Url = link.linkDetails.Url,
                    ShareId = link.linkDetails.ShareId,
                    LinkKind = link.linkDetails.LinkKind,
                    IsEditLink = link.linkDetails.IsEditLink,
                    IsReviewLink = link.linkDetails.IsReviewLink,
                    BlocksDownload = link.linkDetails.BlocksDownload,
                    AllowsAnonymousAccess = link.linkDetails.AllowsAnonymousAccess,
                    RestrictedShareMembership = link.linkDetails.RestrictedShareMembership,
                    Expiration = link.linkDetails.Expiration,
                    MemberNames = (link.linkMembers?.results ?? new List<ShareUser>()).Select(member => string.IsNullOrWhiteSpace(member.name) ? member.email : member.name).Where(name => !string.IsNullOrWhiteSpace(name)).ToList()
                });

                // Returns null when the payload's results list is null. It returns an empty list
                // when no link passes the filter.
                return links?.ToList();
            },
            origin: DMFTaskQueueItem.Origin.Scheduled);
        }

        #endregion Getters


        #region DMF

        /// <summary>
        /// Get document metadata via Rest
        /// </summary>
        /// <param name="Path">Document full path</param>
        /// <returns>Key/value pair of document metadata</returns>
        public List<KeyValue> GetDocumentMetadata(string Path)
        {
            // Passes the fetch delegate with origin PersonalSite. The itemId and siteUrl arguments
            // are not used inside it.
            return LocalServiceApplication.Current.Context.TryGetDocumentMetadata(Path, (itemId, siteUrl) =>
            {
                // The property call is made with the path and the current LocalDMFContext.
                var getDocumentResult = DMFUtilities.Rest.GetAllSpecifiedFileProperties.Invoke(Path, LocalServiceApplication.Current.Context as LocalDMFContext);

                if (getDocumentResult is HTTP200)
                {
                    // The 200 payload is converted to generic results and cast to ResultObjectV1,
                    // and its d member holds the property list.
                    var document = ((DMFUtilities.Rest.ResultObjectV1)((getDocumentResult as HTTP200)?.info("Successfully got document metadata", DateTime.Now)).ToGenericResults().Value).d;
                    // Only entries keyed "DefaultEncodingURL" are kept, so a fresh fetch never
                    // yields the ItemPath or Path keys that GetEncoding also checks.
                    return document.results.Where(x => x.Key == "DefaultEncodingURL").ToList();
                }

                DMFUtilities.Trace.WriteError($"Unable to retrieve document metadata for '{Path}'].");
                // Any non-200 result is traced and gives null. GetEncoding turns that null into
                // "unknown".
                return null;

            }, DMFTaskQueueItem.Origin.PersonalSite);
        }

        /// <summary>
        /// Get the DMF docsubtype value using the DMF.GetFile function
        /// </summary>
        /// <param name="path">Path of document</param>
        /// <returns>The docsubtype of the docsubtype</returns>
        public string GetDMFDocSubtype(string path)
        {
            // The item argument is not used. The subtype is read from the server response for
            // path, with origin DocumentManagementSite.
            return LocalServiceApplication.Current.Context.TryGetDocSubType(path,item=>
            {
                var result = RallaVik.DMF.SharePoint.GetFile.Invoke(path, LocalServiceApplication.Current.Context as LocalDMFContext);

                switch (result)
                {
                    case HTTP200 _:
                        var resultInfo = (result as HTTP200)?.info("Get file list", DateTime.Now);

                        ((DMFUtilities.AggregatedInformationBase)resultInfo).Log("File properties", DMFUtilities.StatusLog.Status.Success);

                        XmlDocument docFile = (XmlDocument)((HTTP200)result).Value;
                        // Navigates by position: the fourth child node of the document, then its
                        // first child, then that element's docsubtype attribute. A response with
                        // another layout does not reach the attribute.
                        return docFile.ChildNodes[3].ChildNodes[0].Attributes?["docsubtype"].Value;
                    // A 500 is logged as an error. Every other non-200 result goes to the default
                    // branch, which logs it through the HTTP0 cast.
                    case HTTP500 _:
                        ((DMFUtilities.AggregatedInformationBase)(result as HTTP500)?.info("Get file list", DateTime.Now)).Log("File properties", DMFUtilities.StatusLog.Status.Error);
                        break;
                    default:
                        ((DMFUtilities.AggregatedInformationBase)((result as HTTP0)?.info("Get file list", DateTime.Now)))
                            .Log("File properties", DMFUtilities.StatusLog.Status.Error);
                        break;
                }
                // Reached for every non-200 result.
                return null;
            },origin: DMFTaskQueueItem.Origin.DocumentManagementSite);
        }

        /// <summary>
        /// Get the DMF IconURL value using the DMF.GetFile function
        /// </summary>
        /// <param name="path">Path of document</param>
        /// <returns>The docsubtype of the IconURL</returns>
        public string GetDocumentIconURL(string path)
        {
            // No origin is passed here, unlike GetDMFDocSubtype, so TryGetIconUrl uses its own
            // default.
            return LocalServiceApplication.Current.Context.TryGetIconUrl(path,
                item => {
                    var result = RallaVik.DMF.SharePoint.GetFile.Invoke(path, LocalServiceApplication.Current.Context as LocalDMFContext);

                    switch (result)
                    {
                        case HTTP200 _:
                            var resultInfo = (result as HTTP200)?.info("Get file list", DateTime.Now);

                            ((DMFUtilities.AggregatedInformationBase)resultInfo).Log("File properties", DMFUtilities.StatusLog.Status.Success);

                            XmlDocument docFile = (XmlDocument)((HTTP200)result).Value;
                            // Uses the same positional path into the response as GetDMFDocSubtype,
                            // then reads both docsubtype and container from that element.
                            var attributes = docFile.ChildNodes[3].ChildNodes[0].Attributes;
                            string docsubtype = attributes["docsubtype"].Value;
                            string container = attributes["container"].Value;
                            // The prefix is the container text before the first backslash,
                            // upper-cased. For example, container "abc\lib\folder" with docsubtype
                            // "Memo" gives "ABC_Memo". A container with no backslash makes IndexOf
                            // return -1, and Substring then throws ArgumentOutOfRangeException.
                            string prefix = container.Substring(0, container.IndexOf('\\')).ToUpper();
                            return prefix + "_" + docsubtype;
                        case HTTP500 _:
                            ((DMFUtilities.AggregatedInformationBase)(result as HTTP500)?.info("Get file list", DateTime.Now)).Log("File properties", DMFUtilities.StatusLog.Status.Error);
                            break;
                        default:
                            ((DMFUtilities.AggregatedInformationBase)((result as HTTP0)?.info("Get file list", DateTime.Now)))
                                .Log("File properties", DMFUtilities.StatusLog.Status.Error);
                            break;
                    }
                    // Any non-200 result gives null.
                    return null;
                });
        }

        /// <summary>
        /// Get document ID using local files mapping
        /// </summary>
        /// <param name="filePath">File path</param>
        /// <param name="mapDoc">Dictioanary<Filepath, mapDocument/param>
        /// <returns></returns>
        public string GetDocID(string filePath, Dictionary<string, string> mapDoc)
        {
            // The stopwatch is reset after the lookup. Its elapsed time is not read in this
            // method.
            var sw = Stopwatch.StartNew();
            var docID = LocalServiceApplication.Current.Context.TryGetDocID(filePath, (itemId, siteUrl) =>
            {
                // These checks run inside the delegate, so they throw only when TryGetDocID
                // invokes it, and how the exceptions surface depends on TryGetDocID.
                if (string.IsNullOrWhiteSpace(filePath))
                    throw new ArgumentException("filePath");
                if (mapDoc == null)
                    throw new ArgumentNullException("mapDoc");
                // The local map is consulted only when the context is a LocalDMFContext. The bound
                // context variable is not used further.
                if (LocalServiceApplication.Current.Context is LocalDMFContext context)
                {
                    string docId = null;
                    // TryGetValue leaves docId null on a miss. A missing, empty or blank mapping
                    // falls through to the server call.
                    mapDoc.TryGetValue(filePath, out docId);
                    if (!string.IsNullOrWhiteSpace(docId))
                        return docId;
                }

                var getDocumentResult = RallaVik.DMF.SharePoint.GetDocID.Invoke(filePath, LocalServiceApplication.Current.Context as LocalDMFContext);
                if (getDocumentResult is HTTP200 httpResult)
                {
                    httpResult.info("Success in DMF.GetDocumentId()", DateTime.Now).Log("Get DocumentID", StatusLog.Status.Success);

                    var xmlResult = (XmlDocument)httpResult.Value;
                    // The XPath takes the root element named items in any namespace, any child of
                    // it, and that child's document_id attribute. When several children exist, the
                    // first match is returned.
                    return xmlResult.DocumentElement.SelectSingleNode("/*[local-name()='items']/*/@document_id").Value;
                }

                ((getDocumentResult as HTTP0)?.info("Failure in DMF.GetDocumentId()", DateTime.Now)
                    ?? (getDocumentResult as HTTP400)?.info("Failure in DMF.GetDocumentId()", DateTime.Now)).Log("Get DocumentID", StatusLog.Status.Error, error: true);

                // A failed call returns null after logging through the HTTP0 or HTTP400 cast.
                return null;
            }, DMFTaskQueueItem.Origin.Ribbon);
            // Reached only if TryGetDocID returns normally.
            sw.Reset();

            return docID;
        }

        #endregion DMF

        #region Utility

        /// <summary>
        /// Handle db request message. 
        /// </summary>
        /// <param name="messageRequest">Message request</param>
        /// <return>DB respond</return>
        public DatabaseRespond HandleDbMessageRequest(DatabaseRequest messageRequest)
        {
            // Forwards the request to the application's database manager and returns its response
            // unchanged.
            return LocalServiceApplication.Current.DatabaseManager.HandleDatabaseRequest(messageRequest);
        }

        public string GetCurrentTime()
        {
            // The time string comes from the tray app, not from this process's clock.
            return LocalServiceApplication.Current.TrayApp.GetCurrentTime();
        }

        public byte[] GetUrlResource(string urlPath)
        {
            // Returns the bytes fetched by the helper for the given URL path.
            return DMFUtilities.Helper.GetUrlResource(urlPath);
        }

        /// <summary>
        /// Get encoding of 
        /// </summary>
        /// <param name="filePath"></param>
        /// <param name="useRestAPI"></param>
        /// <returns></returns>
        public string GetEncoding(string filePath, bool useRestAPI = false)
        {
            // Without useRestAPI the method returns this empty string. The REST path returns
            // "unknown" when none of the keys is found.
            string encoding = String.Empty;

            try
            {
                if (useRestAPI == true)
                {
                    // Metadata goes through GetDocumentMetadata, so it passes through the same
                    // context lookup and origin PersonalSite.
                    var getAttributes = GetDocumentMetadata(filePath);
                    if (getAttributes == null)
                        throw new Exception("Unable to retrieve the attributes to instantiate the HowToOpenHelper object.");
                    else
                    {
                        encoding = "unknown";

                        // Keys are tried in order DefaultEncodingURL, then ItemPath, then Path,
                        // and the first one present wins.
                        if (getAttributes.Exists(x => x.Key == "DefaultEncodingURL"))
                            encoding = getAttributes.Find(x => x.Key == "DefaultEncodingURL").Value;
                        else if (getAttributes.Exists(x => x.Key == "ItemPath"))
                            encoding = getAttributes.Find(x => x.Key == "ItemPath").Value;
                        else if (getAttributes.Exists(x => x.Key == "Path"))
                            encoding = getAttributes.Find(x => x.Key == "Path").Value;
                    }
                }

                return encoding;
            }
            catch (Exception x)
            {
                // Any failure on the REST path is traced and gives "unknown".
                DMFUtilities.Trace.WriteError("Help", x);
            }
            return "unknown";
        }

        public HTTPResult RetryRequestsActionUriAsync(Uri uri, HttpMethod method, string saveOption = null)
        {
            // A new queue item with origin DocumentManagementSite and the label "Service" supplies
            // both the queue and the retry logic for the request.
            DMFTaskQueueItem itemTask = DMFTaskQueueItem.Create(this, null, DMFTaskQueueItem.Origin.DocumentManagementSite, null, "Service", null);
            var factory = new HttpRequestMessageFactory(new HttpMessageInvokerFactory());
            // Blocks on .Result, so the caller waits for the retried request. A non-null
            // saveOption is sent as a UTF-8 application/json body, and null sends no body.
            return itemTask.TaskQueue.StartNewAsync(() => itemTask.WithRetryUriAsync(factory, uri, method, saveOption == null ? null : new StringContent(saveOption, Encoding.UTF8, "application/json"))).Result;
        }

        #endregion


    
    #region Service Actions

        /// <summary>
        /// Report event back to tray app
        /// </summary>
        public void ReportEvent(string logFile, Exception ex)
        {
            // Only a tray app of type TrayAppBase can receive the UI event. For any other tray app
            // nothing is written to the event log.
            var tport = LocalServiceApplication.Current.TrayApp as TrayAppBase;
            if (tport == null)
            {
                return;
            }
            // Get a unique reference for the log
            Guid exceptionGUID = Guid.NewGuid();

            // Since it is a generic method, create a set of events with unique GUIDs
            System.Diagnostics.EventLog eventLogger = new System.Diagnostics.EventLog();
            // Event log entries use the assembly title as their source.
            eventLogger.Source = Util.GetAssemblyTitle;
            // Two entries are written: this one holds the marker and the GUID, and the next holds
            // the exception text. The same GUID goes to the tray app message, so the UI notice can
            // be matched to the log.
            eventLogger.WriteEntry("##EXCEPTION-GUID##" + exceptionGUID.ToString(), System.Diagnostics.EventLogEntryType.Error);

            //this is where an admin can act on the error regardless of a user is logging in
            eventLogger.WriteEntry(ex.ToString(), System.Diagnostics.EventLogEntryType.Error);

            // Now raise event to the client UI to inform the end user of the exception as well
            tport.OnMessageEventArgs(new MessageEventArgs { Message = "##EXCEPTION##:" + exceptionGUID.ToString(), Type = MessageType.SpecialEvent });
        }
        /// <summary>
        /// Report error message back to error window
        /// </summary>
        /// <param name="guid">GUID</param>
        /// <param name="message">Error Message</param>
        public void ReportErrorMessage(string guid, string message)
        {
            // Written as one Information entry with the same "##EXCEPTION-GUID##" marker as
            // ReportEvent, followed by a dashed separator line and the message, so it can be
            // paired with the earlier error entries by GUID.
            System.Diagnostics.EventLog eventLogger = new System.Diagnostics.EventLog();
            eventLogger.Source = Util.GetAssemblyTitle;
            eventLogger.WriteEntry("##EXCEPTION-GUID##" + guid + "\r\n---------------------------------------------------------------------------------------------------------\r\n" + message, System.Diagnostics.EventLogEntryType.Information);
        }
        /// <summary>
        /// Report remote event. This is not used yet. Can implement several feature if service needed
        /// </summary>
        /// <param name="foldername">Remote computer</param>
        /// <param name="eventLogName">Remote event log</param>
        /// <param name="ex">Exception</param>
        public void ReportRemoteEvent(string foldername, string eventLogName, Exception ex)
        {
        }
        /// <summary>
        /// Let DMF service know user have been identified.
        /// </summary>
        public void ConfirmUserIdentified()
        {
            // Reschedules UserIdTimer to fire after x1000ms. With a zero period, Change on a
            // System.Threading.Timer makes it fire once instead of repeating.
            UserIdTimer.Change(x1000ms, TimeSpan.Zero);
        }
        /// <summary>
        /// Find Favorites with specified path
        /// </summary>
        /// <param name="path">Specified path</param>
        /// <returns>Favorites in tree structure</returns>
        public WpfFavouriteRootVM FindFavouritesWithPath(string path)
        {
            // Blocks until the favourites cache is loaded, so the tree below is the cached
            // instance.
            WpfFavouriteRootVM cache = LocalServiceApplication.Current.TrayApp.LoadFavoritesCacheAsync().Result;
            // The matches are taken before the cached tree is pruned below. The pruning changes
            // the cached favourites themselves, not a copy, so the cache is reloaded afterwards.
            var treeItems = cache.AllChildItems.Where(i => i.Path == path).ToList();
            // The results are collected under a new root that is separate from the cache.
            var foundItems = new WpfFavouriteRootVM();

            foreach (var foundItem in treeItems)
            {
                var item = foundItem;
                // Climbs from the match toward the cache root. At each level the parent drops
                // every child except the current item, so only the branch leading to the match is
                // left. The object cast makes this a reference comparison with the root.
                while ((object)item.Parent != cache)
                {
                    // Example: for cache → G1 → {F1, F2} with F1 matching, G1 removes F2. The item
                    // then becomes G1, whose parent is the cache, so the loop stops and G1, now
                    // holding only F1, is added.
                    item.Parent.RemoveChild(item.Parent.AllChildItems.Except(new List<WpfTreeItemVM> { item }).ToList()); // Remove other nodes except the current found item
                    item = item.Parent; // Then target item should be parent, after transfer the item tree
                }
                // The top of the kept branch is added to the result.
                foundItems.AddChild(new List<WpfTreeItemVM> { item });
            }

            // Reloading replaces the pruned cache so later readers see the full favourites again.
            LocalServiceApplication.Current.TrayApp.LoadFavoritesCacheAsync().Wait();

            return foundItems;
        }

        #endregion Service Actions

        #region IRegistryCallbacks Actions

        public void PublishDisableTrayAppFavouriteSubmenu()
        {
            // Sent to IRegistryCallbacks subscribers, not IMessageCallbacks.
            Action<IRegistryCallbacks> registryCallbacks = callback => callback.PublishDisableTrayAppFavouriteSubmenu();
            SafeInvokeCallbacks(registryCallbacks);
        }

        public void PublishReloadConfig()
        {
            // The callback type is inferred from the lambda. No label is given.
            SafeInvokeCallbacks(callback => callback.PublishReloadConfig());
        }

        public void PublishReloadThemes()
        {
            //Call PublishReloadThemes when theme files are updated. Called from Config Service.
            Action<IMessageCallbacks> messageCallbacks = callback => callback.PublishReloadThemes();
            // Forwards the reload to each callback without touching local state.
            SafeInvokeCallbacks(messageCallbacks);
        }

        public bool PublishReloadFavourites()
        {
            // The tray app reloads first, then clients are told. The method returns true whatever
            // the outcome.
            LocalServiceApplication.Current.TrayApp.ReloadFavourites();
            SafeInvokeCallbacks(callback => callback.PublishReloadFavourites());
            return true;
        }

        public void PublishReloadCustomButtons()
        {
            // Forwards the custom button reload to each callback.
            SafeInvokeCallbacks(callback => callback.PublishReloadCustomButtons());
        }

        public void PublishLoadRecentSearches(string path)
        {
            // Forwards the path so each client can load recent searches for it.
            SafeInvokeCallbacks(callback => callback.PublishLoadRecentSearches(path));
        }
        #endregion


        public bool VerifyRecordFromSaveToRecordsCenter(RallaVik.DMF.ServiceTypes.Rest.Results<RallaVik.DMF.ServiceTypes.Rest.SaveToRecordsCenter> results)
        {
            // Checks only the first result's first item. Its document_id is passed to IsRecord,
            // and an empty results list makes the indexing throw.
            return RallaVik.DMF.SharePoint.Helper.IsRecord(results.results[0].d.items.results[0].document_id, LocalServiceApplication.Current.Context as LocalDMFContext);
        }

        private static string GetDocumentType(ClientContext siteContext, string contentTypeID,
                                              string customRecordsCenterLibID)
        {
            // An empty ID or the text "0" yields an empty string, with no server round trip.
            if (string.IsNullOrEmpty(contentTypeID) || string.Equals(contentTypeID, "0", StringComparison.OrdinalIgnoreCase))
                return string.Empty;

            // The lookup list is found by the GUID held in
            // LDMFGlobal.ContentTypeID_RecordsCenterProperties.
            List dmOnlyContentTypeLib = siteContext.Web.Lists.GetById(new Guid(LDMFGlobal.ContentTypeID_RecordsCenterProperties));
            // CAML query for items whose Title contains the content type ID.
            // SecurityElement.Escape turns XML-special characters in the ID into entities so they
            // cannot break the View XML.
            CamlQuery qry = new CamlQuery() { ViewXml = "<View><Query><Where><Contains><FieldRef Name = \'Title\' /><Value Type=\'Text\'>" + System.Security.SecurityElement.Escape(contentTypeID) + "</Value></Contains></Where></Query></View>" };
            var dmOnlyContentTypes =
                dmOnlyContentTypeLib.GetItems(qry);
            siteContext.Load(dmOnlyContentTypes);
            // First server round trip: it loads the matching list items.
            siteContext.ExecuteQuery();

            if (dmOnlyContentTypes.Count > 0)
            {
                // Only the first matching item is used. Its RecordsCenterDocumentType taxonomy
                // field supplies the term GUID.
                var seOnlyContentTypeID =
                    dmOnlyContentTypes.FirstOrDefault()["RecordsCenterDocumentType"].ConvertTo<TaxonomyFieldValue>().
                                       TermGuid;
                if (!string.IsNullOrEmpty(seOnlyContentTypeID))
                {
                    Microsoft.SharePoint.Client.Site siteToDMOnly =
                        new Microsoft.SharePoint.Client.Site(siteContext, siteContext.Url);
                    // The term is looked up in the site collection term store by that GUID, which
                    // needs a second round trip.
                    var recordsCenterProps =
                            siteToDMOnly.SiteCollectionTermStore.GetTerm(new Guid(seOnlyContentTypeID));
                    siteContext.Load(recordsCenterProps);
                    siteContext.ExecuteQuery();
                    // The result is the term's Name. Every path that finds no item or no term GUID
                    // ends in an empty string.
                    if (recordsCenterProps != null)
                        return recordsCenterProps.Name;
                }
            }

            return string.Empty;
        }

        /// <summary>
        /// Close all UI explorer with same path.
        /// </summary>
        /// <param name="path">Currently opening path path</param>
        public void CloseTreeUi(string path)
        {
            // Raises the notification with the path, and its handlers close matching UI.
            this.OnShowDeletedUINotification(new OpeningNotificationEventArgs() {OpeningPath = path});
        }

        #region Connect Dialog

        /// <summary>
        /// Authenticate user credential
        /// </summary>
        /// <param name="tenantUrl">Office365 tenant url</param>
        /// <returns>True if success</returns>
        public bool O365OLAsAuthorised(string tenantUrl)
        {
            // An earlier ADFS error or an offline web client ends the check at once with false.
            if (LocalServiceApplication.Current.ADFSSettingError != null || LocalServiceApplication.Current.WebClientStatus == MessageReporting.WebClientStatus.Status.Offline)
            {
                return false;
            }

            // A new sign-in is tried only when no settings are stored or the stored
            // AuthorizedUsername differs from tenantUrl, compared case-insensitively. Matching
            // settings return true at the end.
            if (LocalServiceApplication.Current.ADFSSettings == null || !LocalServiceApplication.Current.ADFSSettings.AuthorizedUsername.Equals(tenantUrl, StringComparison.OrdinalIgnoreCase))
            {
                if (!string.IsNullOrWhiteSpace(tenantUrl))
                {
                    // The account settings are fetched from the tenant URL passed in.
                    var adfsSettings = OAuthenticationHelper.GetSharePointOLAccount(portalUrl: tenantUrl);

                    if (adfsSettings == null)
                    {
                        Trace.WriteVerbose($"Failed to get OAuthenticationHelper for {tenantUrl}.");
                        // A failed account lookup records AlreadySyncing as the error, so later
                        // calls return false at the first check.
                        LocalServiceApplication.Current.ADFSSettingError = ADFSSettingError.AlreadySyncing;
                        return false;
                    }

                    //Check if there is cached authentication
                    CookieCollection cookies = adfsSettings.Cookies?.GetCookieCollection();
                    // The settings' ArtifactStorageWSDLUrl, not tenantUrl, is what isTokenValid
                    // receives as its tenantUrl argument.
                    if (isTokenValid(cookies, adfsSettings.ArtifactStorageWSDLUrl))
                    {
                        // The new settings are stored only after the cached cookies pass the
                        // check.
                        LocalServiceApplication.Current.ADFSSettings = adfsSettings;
                        return true;
                    }

                    // Maintain the current state
                    LocalServiceApplication.Current.ADFSSettingError = adfsSettings.IsSyncingTenantSetting 
                        ? ADFSSettingError.AlreadySyncing 
                        : ADFSSettingError.CannotLoginFromService;

                    return false;
                }
                // A blank tenantUrl switches to offline mode, clears any error and reports
                // success.
                LocalServiceApplication.Current.OfflineMode = true;
                LocalServiceApplication.Current.ADFSSettingError = null;
                return true;
            }
            return true;
        }


        private bool isTokenValid(CookieCollection cookies, string tenantUrl)
        {
            if (cookies != null)
            {
                // The request URL is the given base followed by the Description of the first
                // DescriptionAttribute on the ADFS member of ArtifactStorageWSDLUrlType.
                var checkReq = WebRequest.Create(tenantUrl + LDMFGlobal.ArtifactStorageWSDLUrlType.ADFS.DescriptionAttributes()[0].Description) as HttpWebRequest;
                checkReq.CookieContainer = new CookieContainer();
                checkReq.CookieContainer.Add(cookies);
                // Credentials come from the settings already stored. O365OLAsAuthorised assigns
                // the new settings only after this returns true, so this may be null or the
                // previous account's credential.
                checkReq.Credentials = LocalServiceApplication.Current.ADFSSettings?.UserCredential;
                checkReq.Method = "GET";

                try
                {
                    // HttpWebRequest.GetResponse throws WebException for error status codes, and
                    // that is caught below as false. Only a 200 response counts as valid.
                    var cachedStorage = checkReq.GetResponse() as HttpWebResponse;
                    checkReq.Abort();
                    if (cachedStorage != null && cachedStorage.StatusCode == HttpStatusCode.OK)
                    {
                        return true;
                    }
                }
                catch (WebException)
                {
                    return false;
                }
            }
            // Null cookies, or a response that is not 200, give false.
            return false;
        }

        #endregion

        #region IRegistryServices Actions (CloseTrayApp)


        public bool CloseTrayApp()
        {
            // Always returns true after asking the tray app to exit.
            LocalServiceApplication.Current.TrayApp.Exit();
            return true;
        }

        #endregion


    #region Getters
    /// <summary>
        /// Get user setting from DMF service host
        /// </summary>
        /// <returns></returns>
        public UserSetting GetUserSetting()
        {
            // The setting is created on first use and kept on LocalServiceApplication.Current, so
            // later calls return the same instance.
            if (LocalServiceApplication.Current.UserSetting == null)
            {
                LocalServiceApplication.Current.UserSetting = ConfigurationManager.Create(this, null, LocalServiceApplication.Current.Context, null);
            }
            return LocalServiceApplication.Current.UserSetting;
        }
        /// <summary>
        /// Get provider setting
        /// </summary>
        /// <returns></returns>
        public List<ProviderSetting> GetProviderSetting()
        {
            var providerConfig = new List<ProviderSetting>();
            // Collects the Value of every entry from AllSettings, in enumeration order.
            foreach (var provider in LocalServiceApplication.Current.ProviderFactoryManager.AllSettings())
            {
                providerConfig.Add(provider.Value);
            }
            return providerConfig;
        }

        /// <summary>
        /// Called from Tray App to get SharePoint Document Profiles
        /// </summary>
        /// <returns></returns>
        public DocumentProfile[] GetSPDocumentProfiles()
        {
            // Returns the context's SP_DocumentProfiles property as it stands.
            return LocalServiceApplication.Current.Context.SP_DocumentProfiles;
        }

        #endregion



    #region Service Actions

        /// <summary>
        /// Open recent searches
        /// </summary>
        /// <returns>Search results in tree structure</returns>
        public WpfRecentRootVM PublishOpenRecent()
        {
            // Reads recents straight from the tray app, skipping the "Recents" cache that
            // GetRecentsFromRegistry checks first.
            return LocalServiceApplication.Current.TrayApp.GetRecents();
        }
        //==========================================================================================>
        //
        //
        // Favourite Functions in the Local Service
        //
        //==========================================================================================>

        #region Utility

        /// <summary>
        /// Check if current user is admin
        /// </summary>
        /// <returns>True if yes</returns>
        private bool IsAdmin()
        {
            // Reads the flag from DMFTaskQueueItem.Current, the queue item that the static
            // property returns at the time of the call.
            return DMFTaskQueueItem.Current.IsAdmin;
        }

        #endregion Utility

        //==========================================================================================>
        //
        //
        // END Favourite Functions in the Local Service
        //
        //==========================================================================================>



        #region Setters

        public void PublishReloadSomePopupMenus(IEnumerable<PopupMenuType> typesThatChanged)
        {
            // The changed popup menu types are passed through as given, so each client decides
            // which menus to reload.
            Action<IMessageCallbacks> messageCallbacks = callback => callback.PublishReloadSomePopupMenus(typesThatChanged);

            SafeInvokeCallbacks(messageCallbacks,"Publish reload some popup menus");
        }

        public void PublishReloadTitles()
        {
            Action<IMessageCallbacks> messageCallbacks = callback => callback.PublishReloadTitles();

            // The label names the dispatch for SafeInvokeCallbacks.
            SafeInvokeCallbacks(messageCallbacks, "Publish reload titles");
        }

        public void PublishReloadForegroundColour()
        {
            Action<IMessageCallbacks> messageCallbacks = callback => callback.PublishReloadForegroundColour();
            // No label is passed for this dispatch.
            SafeInvokeCallbacks(messageCallbacks);
        }
        #endregion Setters

        #endregion Service Actions
    }
}
