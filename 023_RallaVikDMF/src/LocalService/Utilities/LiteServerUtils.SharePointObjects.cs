/*
 * Fetches SharePoint data for the local service: lists by id, list ids from search rows, a
 * lightweight web, the regional time zone offset, file version labels, the server build type, file
 * and folder recycling, a Teams shared library id, OneDrive open links and paged list view data.
 * List retrieval runs through three steps: ids are deduplicated and cut into batches, each batch
 * becomes one filtered REST request run in parallel, and the results land in a concurrent bag that
 * is sorted at the end. The time zone offset, build type and Teams library id share
 * LocalServiceCache.Default under their own keys. The build type and Teams library id are cached
 * only when a non-empty result comes back, so failed lookups are tried again on the next call.
 * GetListData chooses between the RenderListDataAsStream path and the older render path from the
 * server build type.
 */
using RallaVik.DMF.Cache;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.DataContracts;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.ServiceTypes.Rest.Rldas;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Utilities;
using RallaVik.SharePoint.Types.Utilities;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Utilities;
using Newtonsoft.Json.Linq;
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Dynamic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Mime;
using System.Runtime.Caching;
using System.Security.Principal;
using System.ServiceModel;
using System.Threading.Tasks;
using System.Web;
using Task = System.Threading.Tasks.Task;

namespace RallaVik.DMF.LocalService.Utilities
{
    public partial class LiteServerUtils
    {
        #region SharePoint Objects

        /// <summary>
        ///     Returns the SharePoint Lists for the provided Ids, ordered by display text, with lists of base template 100 placed last.
        /// </summary>
        /// <param name="listIds">Collection of ListIds to retrieve</param>
        /// <param name="parentWeb">The parenting Web all lists will be found within</param>
        /// <param name="titleFilters">Substring filters to apply to the List titles.</param>
        /// <returns></returns>
        static List<miveRenArtifact> BatchGetLists(IReadOnlyCollection<string> listIds, miveRenWeb parentWeb, IList<string> titleFilters)
        {
            // A null or empty id collection returns an empty list without any server request.
            if (listIds == null || !listIds.Any()) return new List<miveRenArtifact>();

            // Each batch becomes one request whose $filter carries at most 25 "Id eq guid"
            // clauses; for example, 60 unique ids give batches of 25, 25 and 10.
            var batches = SplitIntoBatches(listIds, 25);
            // A ConcurrentBag is used because the parallel batch workers add to it at the same
            // time; its order is not defined, which is why the results are sorted afterwards.
            var allLists = new ConcurrentBag<miveRenArtifact>();

            // Batches run concurrently, each with its own request; an exception in any batch
            // surfaces from Parallel.ForEach as an AggregateException.
            Parallel.ForEach(batches, (ids) =>
            {
                AddBatchListsToBag(ids, parentWeb, titleFilters, allLists);
            });

            // Only miveRenList items are kept; libraries with base template 100 are ordered
            // separately and appended after all other lists.
            var orderedLists = allLists.Where(c => c is miveRenList l && l.BaseTemplate != 100).OrderBy(c => c.DisplayText).ToList();
            var orderedDefaultDocumentsLibraries = allLists.Where(c => c is miveRenList l && l.BaseTemplate == 100).OrderBy(c => c.DisplayText).ToList();

            // The base template 100 group goes after all the others; for example, lists "Tasks"
            // (171), "Documents" (100) and "Assets" (101) come out as Assets, Tasks, Documents.
            orderedLists.AddRange(orderedDefaultDocumentsLibraries);

            return orderedLists;
        }

        /// <summary>
        /// Splits a collection into batches.
        /// </summary>
        /// <remarks>
        /// We're also dedupling the provided collection prior to batching.
        /// </remarks>
        static IList<IList<T>> SplitIntoBatches<T>(IEnumerable<T> collection, int batchSize)
        {
            // currentRow indexes the batch being filled; the list starts with one empty batch, so
            // an empty input yields a single empty batch rather than none.
            var currentRow = 0;
            var batches = new List<IList<T>>
                              {
                                  new List<T>()
                              };
            var dedupedCollection = new List<T>();

            foreach (var item in collection)
            {
                // Deduplication is a linear scan with Equals, so the first occurrence is kept and
                // the cost grows quadratically; for strings Equals is ordinal and case-sensitive,
                // so ids differing only in case stay separate.
                if (dedupedCollection.Any(i => i.Equals(item))) continue;

                dedupedCollection.Add(item);

                // A new batch opens only when another unique item arrives after the current batch
                // is full, so no empty batch is left at the end; exactly 25 items with batchSize
                // 25 give one batch.
                if (batches[currentRow].Count >= batchSize)
                {
                    batches.Add(new List<T>());
                    currentRow++;
                }

                batches[currentRow].Add(item);
            }

            return batches;
        }

        /// <summary>
        /// Adds batched calls to the bag.
        /// </summary>
        static void AddBatchListsToBag(IEnumerable<string> ids, miveRenWeb parentWeb, IList<string> titleFilters, ConcurrentBag<miveRenArtifact> bag)
        {
            var siteId = parentWeb.SiteID;
            var url = parentWeb.FullPathString;
            // Builds an OData filter such as "Id eq guid'a' or Id eq guid'b'" from the batch ids.
            var queryItems = ids.Select(listId => $"Id eq guid'{listId}'")
                .ToList();
            var query = string.Join(" or ", queryItems);
            // The filter is appended with '&', so this relies on the lists endpoint already
            // carrying a query string.
            var listsEndpoint = $"{SharePointRESTData.GetListsEndPoint(url)}&$filter={query}";

            var response = RequestHelper.GetJsonRequestData<ServiceTypes.Rest.Lists>(listsEndpoint, url);

            // When the response or its results are null, this batch adds nothing and the other
            // batches still proceed.
            if (response == null) return;

            var lists = response.results;

            if (lists == null) return;

            // titleFilters must not be null; an empty filter list turns off title filtering.
            if (!titleFilters.Any())
            {
                AddItemsToBag(SharePointRESTData.GetListArtifactsFromRestLists(url, siteId, lists), bag);
            }
            else
            {
                // When filters are present, a list is kept if its title contains any filter,
                // ignoring case, and lists with blank titles are dropped; filter "proj" keeps
                // "Project Docs" and "Old PROJ".
                var filteredLists = lists.Where(l => !string.IsNullOrWhiteSpace(l?.Title) &&
                                                     titleFilters.Any(f => l.Title.IndexOf(f, StringComparison.OrdinalIgnoreCase) >= 0)).ToList();

                AddItemsToBag(SharePointRESTData.GetListArtifactsFromRestLists(url, siteId, filteredLists), bag);
            }
            
        }

        static void AddItemsToBag<T>(IEnumerable<T> items, ConcurrentBag<T> bag)
        {
            foreach (var item in items)
            {
                // Null artifacts are skipped so that only real items reach the bag.
                if (item == null) continue;

                bag.Add(item);
            }
        }

        /// <summary>
        /// Retrieves ListIds from Search SQL Cells.
        /// </summary>
        static List<string> GetListIdsFromSearchResults(ServiceTypes.Rest.Search.SearchResults searchResults, string webTitle, IList<string> filters)
        {
            // When the web title contains any filter (ignoring case), list rows are also screened
            // by the list part of their title; otherwise every list row passes, and with no
            // filters Any is false, so there is no screening.
            var checkListTitles = filters.Any(f => webTitle.IndexOf(f, StringComparison.OrdinalIgnoreCase) >= 0);
            var listIds = new List<string>();

            // Assumes the whole search response chain down to the row results is populated.
            foreach (var row in searchResults.query.PrimaryQueryResult.RelevantResults.Table.Rows.results)
            {
                if (TryGetListIdFromSearchResult(row, checkListTitles, filters, out var listId))
                {
                    // Keeps first-seen order and drops repeats; ids are already lowercased with
                    // their braces trimmed, so "{ABC}" and "abc" collapse into one entry.
                    if (!listIds.Contains(listId)) listIds.Add(listId);
                }
            }

            return listIds;
        }

        /// <summary>
        /// Returns a ListId from a Search Cell row.
        /// </summary>
        static bool TryGetListIdFromSearchResult(ServiceTypes.Rest.Search.Row row, bool checkListTitles, IList<string> filters, out string listId)
        {
            // ToDictionary throws if a row repeats a cell key.
            var cells = row.Cells.results.ToDictionary(item => item.Key, item => item.Value);

            listId = string.Empty;

            // Only rows whose ContentClass starts with "STS_List_" count as lists; any other row
            // yields false.
            if (!cells.ContainsKey("ContentClass") || !cells["ContentClass"].StartsWith("STS_List_")) return false;

            if (checkListTitles)
            {
                if (cells.ContainsKey("Title") && !string.IsNullOrEmpty(cells["Title"]))
                {
                    // The title is split on " - " and its second segment is checked; "Site -
                    // Project Plan" passes with filter "plan" and is rejected with filter
                    // "budget".
                    var titleSplit = cells["Title"].Split(new[] { " - " },
                        StringSplitOptions.RemoveEmptyEntries);

                    // A missing or empty Title, or a title with no " - " separator, skips this
                    // check and the row passes.
                    if (titleSplit.Length >= 2 && filters.All(f => titleSplit[1].IndexOf(f, StringComparison.OrdinalIgnoreCase) < 0)) return false;
                }
            }

            if (!cells.ContainsKey("ListId") || string.IsNullOrEmpty(cells["ListId"])) return false;

            // Normalizes "{1A2B...}" to lowercase text without braces, so ids match those used by
            // the batch filter.
            listId = cells["ListId"].TrimStart('{').TrimEnd('}').ToLowerInvariant();

            // An id that is blank after trimming is rejected.
            return !string.IsNullOrWhiteSpace(listId);
        }

        /// <summary>
        /// Retrieves lightweight Web object.
        /// </summary>
        public static miveRenWeb GetLiteWeb(string webUrl)
        {
            // The CSOM context lives only for this single round trip and is disposed on return.
            using (var context = new miveRenClientContext(webUrl))
            {
                var site = context.Site;
                var web = context.Web;

                // Only the listed properties are requested, and both loads go out together in one
                // ExecuteQuery.
                context.Load(site, s => s.Id);
                context.Load(web, w => w.Id, w => w.Url, w => w.Title, w => w.Description, w => w.EffectiveBasePermissions);
                context.ExecuteQuery();

                // Only the ids, URL, title, description and permissions come from the server;
                // Children, both change tokens and IsLite are fixed values here.
                var mvWeb = new miveRenWeb
                {
                    ID = web.Id,
                    SiteID = site.Id,
                    FullPathString = DMFUtilities.UrlUtility.GetUriString(new Uri(web.Url)), // Ensure Uri encoding is applied
                    DisplayText = web.Title,
                    Description = web.Description,
                    Children = 1,
                    ChangeToken = string.Empty,
                    SiteChangeToken = string.Empty,
                    EffectiveBasePermissions = ConvertPermissions(web.EffectiveBasePermissions),
                    IsLite = true
                };

                return mvWeb;
            }
        }

        #endregion SharePoint Objects

        #region SharePoint Util

        /// <summary>
        /// Retrieves regional settings time zone utc offset. Cached for 1 minute by default.
        /// </summary>
        public static TimeSpan GetTimeZoneOffset(string webUrl)
        {
            var cacheKey = LocalServiceCache.BuildCacheKey("RegionalSettingsTimeZoneOffset", webUrl.TrimEnd('/').ToLowerInvariant());

            // The factory computes the offset when needed; with the sliding expiration, the entry
            // is evicted after one minute without access.
            return LocalServiceCache.Default.AddOrGetExisting(cacheKey, () =>
            {
                using (var context = new miveRenClientContext(webUrl))
                {
                    // Today's midnight is labeled as UTC so the server can format that instant in
                    // the web's regional time zone.
                    var utcNow = DateTime.SpecifyKind(DateTime.Today, DateTimeKind.Utc);

                    // Retrieve avoids CSOM RegionalSettings null reference exception
                    var clientResult = Microsoft.SharePoint.Client.Utilities.Utility.FormatDateTime(context, context.Web, utcNow, DateTimeFormat.ISO8601);
                    context.ExecuteQuery();

                    // The server's local rendering is parsed and marked unspecified so it can be
                    // subtracted from the UTC instant; a server reply of 01:00 for 00:00Z gives +1
                    // hour, and 19:00 on the previous day gives -5 hours.
                    var localNow = DateTime.SpecifyKind(DateTimeUtility.ParseISO8601String(clientResult.Value), DateTimeKind.Unspecified);
                    var offset = localNow.Subtract(utcNow);

                    return offset;
                }
            }, new CacheItemPolicy { SlidingExpiration = new TimeSpan(0, 1, 0) });
        }

        #endregion SharePoint Util

        #region File

        /// <summary>
        /// Enumerates file version labels.
        /// </summary>
        public static IList<string> GetFileVersionLabels(string webUrl, string fileUrl)
        {
            // Created before the try so the catch can return it, which means a failure midway
            // returns whatever labels were already gathered.
            var versionLabels = new List<string>();
            // The request id ties the REST call to the warning trace written on failure.
            var requestId = Guid.NewGuid();
            
            try
            {
                var serverRelativePath = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(fileUrl);
                webUrl = webUrl.TrimEnd('/');

                // One request expands Versions and selects the current UIVersionLabel together
                // with each version's label.
                var file = RequestHelper.GetJsonRequestData<ServiceTypes.Rest.File>(SharePointRESTData.GetFileByServerRelativeUrlWithQueryStringParameter(webUrl, serverRelativePath, $"&$expand=Id,Versions&$select=UIVersionLabel,Versions,Versions/VersionLabel"), webUrl, false, requestId);
                
                // The current label goes first and historical labels follow in server order,
                // skipping repeats; UI "3.0" with versions "1.0", "2.0", "3.0" gives 3.0, 1.0,
                // 2.0.
                if (!string.IsNullOrWhiteSpace(file.UIVersionLabel)) versionLabels.Add(file.UIVersionLabel);

                foreach (var version in file.Versions.results)
                {
                    if (string.IsNullOrWhiteSpace(version?.VersionLabel) || versionLabels.Contains(version.VersionLabel)) continue;

                    versionLabels.Add(version.VersionLabel);
                }

                return versionLabels;
            }
            catch (Exception ex)
            {
                // Any failure, including a null file or Versions, is logged as a warning instead
                // of being thrown.
                DMFUtilities.Trace.WriteWarning(string.Format("Error retrieving file versions. FileUrl:{0} RequestId:{1} Message:{2}", fileUrl, requestId, ex.Message));

                return versionLabels;
            }
        }

        #endregion File

        #region Server

        /// <summary>
        /// Returns the derived Server build type of the server at the provided url
        /// </summary>
        public static ServerBuildType GetServerBuildType(string url)
        {
            // A URL with no resolvable server returns None and writes nothing to the cache.
            var serverUrl = DMFUtilities.UrlUtility.GetServerUrlFromUrl(url);

            if (string.IsNullOrWhiteSpace(serverUrl))
            {
                DMFUtilities.Trace.WriteWarning("Could not retrieve ServerUrl for Url:" + url);

                return ServerBuildType.None;
            }

            var cacheKey = "ServerBuildType:" + serverUrl.ToLowerInvariant();

            // A cached None is ignored; only non-None values are ever stored, so failed detections
            // are retried on every call.
            if (LocalServiceCache.Default.TryGetValue<ServerBuildType>(cacheKey, out var buildType) && buildType != ServerBuildType.None) return buildType;

            // Detection receives the original URL, while the cache key uses the derived server
            // URL.
            buildType = GetServerBuildTypeForUrl(url);

            if (buildType == ServerBuildType.None) return ServerBuildType.None;

            LocalServiceCache.Default.Set(cacheKey, buildType);

            var typeString = buildType.ToString();

            // Telemetry is sent only on a fresh detection, not on cache hits.
            TelemetryServiceClient.TrackTrace("ServerBuildTypeRetrieved", new Dictionary<string, string> { { "Server build type", typeString }, { "Server url", serverUrl } });

            return buildType;
        }

        /// <summary>
        /// Returns a ServerBuildType assuming the url is SharePoint and exists.
        /// </summary>
        static ServerBuildType GetServerBuildTypeForUrl(string serverUrl)
        {
            try
            {
                // SharePoint Online is recognized from the URL alone, without a network call.
                if (serverUrl.IsSharePointOnline()) return ServerBuildType.SharePointOnline;

                using (var context = new miveRenClientContext(serverUrl))
                {
                    // Executes an empty query only so that ServerVersion gets populated from the
                    // response.
                    context.ExecuteQuery();

                    // Major 15 or lower maps to SP2013; otherwise build 10337 or higher maps to
                    // SP2019 and anything lower to SP2016, so 16.0.10337.x gives SP2019 and
                    // 16.0.4351.x gives SP2016.
                    if (context.ServerVersion.Major <= 15) return ServerBuildType.SP2013;

                    return context.ServerVersion.Build >= 10337 ? ServerBuildType.SP2019 : ServerBuildType.SP2016;
                }
            }
            catch (Exception ex)
            {
                // Most likely a SharePoint 2013 or lower server, by default.
                DMFUtilities.Trace.WriteError(ex);

                // Any exception yields None, which GetServerBuildType neither caches nor reports.
                return ServerBuildType.None;
            }
        }
        #endregion Server

        #region Items

        /// <summary>
        /// Deletes the file from SharePoint.
        /// </summary>
        internal static bool DeleteFile(string webUrl, string fileUrl)
        {
            var fileServerRelativeUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(fileUrl);
            // The REST Recycle() call moves the item to the recycle bin rather than deleting it
            // permanently.
            var requestUrl = SharePointRESTData.GetFolderPropertyByServerRelativeUrlEndpoint(webUrl, fileServerRelativeUrl, "Recycle()");

            return DeleteItem(webUrl, requestUrl);
        }

        /// <summary>
        /// Deletes the folder from SharePoint.
        /// </summary>
        internal static bool DeleteFolder(string webUrl, string folderUrl)
        {
            var folderServerRelativeUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(folderUrl);
            var requestUrl = SharePointRESTData.GetFolderPropertyByServerRelativeUrlEndpoint(webUrl, folderServerRelativeUrl, "Recycle()");

            return DeleteItem(webUrl, requestUrl);
        }

        /// <summary>
        /// Delete a File or Folder item.
        /// </summary>
        static bool DeleteItem(string webUrl, string requestUrl)
        {
            var requestId = Guid.NewGuid();
            
            try
            {
                // Posts an empty body and discards the response; reaching the next line without an
                // exception counts as success.
                RequestHelper.GetJsonPostRequestData<EmptyRestResponseObject>(requestUrl, webUrl, string.Empty, false, requestId);
                return true;
            }
            catch (Exception ex)
            {
                // Any exception becomes false after being logged with the request id.
                DMFUtilities.Trace.WriteError($"{nameof(DeleteItem)} - RequestId:{requestId} {ex}");

                return false;
            }
        }

        /// <summary>
        /// Given a Url retrieve Teams Shared Documents Id (i.e. Default Documents Library) for provided Url, otherwise Guid.Empty.
        /// </summary>
        internal static async Task<Guid> GetTeamsSharedLibraryId(string webUrl)
        {
            var requestId = Guid.NewGuid();
            
            try
            {
                // A null URL becomes null here and is caught by the blank check below; the
                // lowercased, slash-trimmed form also serves as the cache key.
                webUrl = webUrl?.TrimEnd('/')?.ToLowerInvariant();

                if (string.IsNullOrWhiteSpace(webUrl))
                {
                    DMFUtilities.Trace.WriteWarning("Provided WebUrl is empty.");

                    return Guid.Empty;
                }

                // Non-365 URLs return Guid.Empty without a request and without touching the cache.
                if (!DMFUtilities.ServerUtils.Is365(webUrl)) return Guid.Empty;

                var cacheKey = "TeamsSharedLibraryId:" + webUrl;

                // Only non-empty ids are ever cached, so a web without the property is queried
                // again on each call.
                if (LocalServiceCache.Default.TryGetValue(cacheKey, out Guid rootFolderId))
                {
                    return rootFolderId;
                }

                var properties = await RequestHelper.GetJsonRequestDataAsync<ItemProperties>($"{webUrl}/_api/Site/RootWeb/AllProperties?$select=GroupDocumentsListId", webUrl, false, requestId);
                
                // A missing property, a non-string value or a string that is not a Guid all give
                // Guid.Empty.
                var groupDocumentsListId = properties != null &&
                                           properties.ContainsKey("GroupDocumentsListId") &&
                                           properties.TryGetStringValue("GroupDocumentsListId", out var groupDocumentsListIdStr) &&
                                           Guid.TryParse(groupDocumentsListIdStr, out var id)
                                           ? id
                                           : Guid.Empty;

                if (groupDocumentsListId != Guid.Empty) LocalServiceCache.Default.Set(cacheKey, groupDocumentsListId);

                return groupDocumentsListId;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Failed to retrieve required Web properties to determine if location is a Teams Shared Documents Root Location. WebUrl:{webUrl} RequestId:{requestId} Exception:{ex}");

                return Guid.Empty;
            }
        }

        #endregion Items

        #region OneDrive Open Links

        /// <summary>
        /// Retrieves the Ids required to create a OneDrive open file link.
        /// </summary>
        async static Task<(Guid SiteId, Guid WebId, Guid ListId, Guid FileId, string LoginName, string Id)> GetOneDriveLinkIdsAsync(string webUrl, string serverRelativeFileUrl)
        {
            // The four requests start together and are awaited as a group; if any one faults,
            // awaiting WhenAll rethrows, and the caller's catch turns that into an empty link.
            var siteTask = RequestHelper.GetJsonRequestDataAsync<ItemProperties>($"{webUrl}/_api/Site?$select=Id", webUrl);
            var webTask = RequestHelper.GetJsonRequestDataAsync<ItemProperties>($"{webUrl}/_api/Web?$select=Id", webUrl);
            var listItemTask = RequestHelper.GetJsonRequestDataAsync<ItemProperties>($"{webUrl}/_api/Web/GetFileByServerRelativeUrl('{serverRelativeFileUrl}')/{WebRequestConstants.LISTITEMALLFIELDSSELECTACTIVITYFOLLOWING}", webUrl);
            var currentUserTask = RequestHelper.GetJsonRequestDataAsync<ItemProperties>($"{webUrl}/_api/Web/currentuser?$select=Id", webUrl);

            await Task.WhenAll(siteTask, webTask, listItemTask, currentUserTask);

            // Guid.Parse below throws on malformed id text; only the user id uses ?., so it alone
            // may come back null.
            var siteIdStr = siteTask.Result.TryGetSPPropertyValue("Id").ToString();
            var webIdStr = webTask.Result.TryGetSPPropertyValue("Id").ToString();
            var listIdStr = listItemTask.Result.TryGetSPPropertyValue("ParentList/Id").ToString();
            var userId = currentUserTask.Result.TryGetSPPropertyValue("Id")?.ToString();
            var loginName = listItemTask.Result.TryGetSPPropertyValue("File/Author/LoginName").ToString();

            // The file id is the list item's Id, read from the same response that supplies the
            // list id and the author login name.
            return (Guid.Parse(siteIdStr), Guid.Parse(webIdStr), Guid.Parse(listIdStr), listItemTask.Result.Id, loginName, userId);
        }

        /// <summary>
        /// Creates an OneDrive File Version History Open Link for the provided file Url.
        /// </summary>
        internal async static Task<string> CreateOneDriveOpenLinkAsync(string fileUrl)
        {
            try
            {
                // Links are produced only for Microsoft 365 URLs; anything else gets an empty
                // string.
                if (!DMFUtilities.ServerUtils.Is365(fileUrl)) return string.Empty;

                var serverRelativeFileUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(fileUrl);
                var containerUrl = DMFUtilities.UrlUtility.GetContainerUrl(fileUrl);
                // The web URL is resolved from the file's containing folder URL, not from the file
                // URL itself.
                var webUrl = GetWebUrlFromUrl(containerUrl);

                if (string.IsNullOrWhiteSpace(webUrl))
                {
                    DMFUtilities.Trace.WriteWarning("WebUrl for Url:" + containerUrl + " is empty!");

                    return string.Empty;
                }

                var (siteId, webId, listId, fileId, loginName, userId) = await GetOneDriveLinkIdsAsync(webUrl, serverRelativeFileUrl);

                // A zero Guid in any id or a blank login name gives an empty link instead of a
                // partial one.
                if (siteId == Guid.Empty || webId == Guid.Empty || listId == Guid.Empty || fileId == Guid.Empty || string.IsNullOrWhiteSpace(loginName))
                {
                    DMFUtilities.Trace.WriteWarning("Could not retrieve valid Ids for ListItem for file url:" + fileUrl);

                    return string.Empty;
                }

                var oneDriveFields = new List<string> { $"userEmail={loginName}", $"siteId={siteId}", $"webId={webId}", $"webUrl={webUrl}", $"listId={listId}", $"fileId={fileId}" };

                if (!string.IsNullOrWhiteSpace(userId)) oneDriveFields.Add($"userId={userId}");

                return $"odopen://openFile?{string.Join("&", oneDriveFields)}";
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);

                return string.Empty;
            }
        }

        #endregion OneDrive Open Links

        /// <summary>
        /// Uses RenderListDataAsStream unless the server build type is None or 2013, in which case
        /// the older RenderListData result is wrapped in a RenderResults; a 500 response becomes a
        /// ListViewThresholdFault with fault code "LVT".
        /// </summary>
        internal static ServiceTypes.Rest.Rldas.RenderResults GetListData(string webUrl, string listServerRelativeUrl, string viewXml, string folderServerRelativeUrl, string queryString, Guid requestId)
        {
            try
            {
                return !DMFUtilities.ServerUtils.IsBuildTypeNoneOr2013(webUrl) ?
                    GetRenderListDataAsStream(webUrl, listServerRelativeUrl, viewXml, folderServerRelativeUrl, queryString, requestId) :
                    new ServiceTypes.Rest.Rldas.RenderResults { ListData = GetRenderListData(webUrl, listServerRelativeUrl, viewXml, folderServerRelativeUrl, queryString, requestId) };
            }
            catch (WebException wex)
            {
                // Only protocol errors carry an HTTP response to inspect; other web exceptions are
                // rethrown unlogged here.
                if (wex.Status == WebExceptionStatus.ProtocolError)
                {
                    var webResponse = wex.Response as HttpWebResponse;
                    var message = $"WebURL:{webUrl} ListPath:{listServerRelativeUrl} ViewXml:{viewXml} RootFolder:{folderServerRelativeUrl} RequestId:{requestId}";

                    if (webResponse != null)
                    {
                        if (webResponse.StatusCode == HttpStatusCode.InternalServerError)
                        {
                            message = $"Microsoft.SharePoint.SPQueryThrottledException.{message}";

                            DMFUtilities.Trace.WriteError(message);
                            // An exception thrown inside this catch is not handled by the general
                            // catch below, so the fault reaches the caller directly.
                            throw new FaultException<ListViewThresholdFault>(new ListViewThresholdFault(message, webUrl), new FaultReason(message), new FaultCode("LVT"));
                        }

                        DMFUtilities.Trace.WriteError(message);
                    }
                }

                // Bare throw keeps the original stack for non-500 protocol errors and all other
                // WebException statuses.
                throw;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Exception occured attempting to retrieve the Render List Data results. \t" +
                                    $"RequestId:{requestId} \tException Message:{ex.Message}");

                // Every other exception is logged with the request id and rethrown unchanged.
                throw;
            }
        }

        static ServiceTypes.Rest.Rldas.RenderResults GetRenderListDataAsStream(string webUrl, string listServerRelativeUrl, string viewXml, 
            string folderServerRelativeUrl, string queryString, Guid requestId)
        {
            var results = new ServiceTypes.Rest.Rldas.RenderResults { ListData = new ServiceTypes.Rest.Rldas.ListData() };

            // The query string is normalized and given a RootFolder parameter for the requested
            // folder before the endpoint is built.
            queryString = ViewQueryHelper.NormalizeQueryStringParameters(queryString);
            queryString = ViewQueryHelper.EnsureRootFolderQueryStringParameter(queryString, folderServerRelativeUrl);

            results.ListData.PrevHref = queryString;

            var endpoint = SharePointRESTData.GetRenderListDataAsStreamEndpoint(webUrl, listServerRelativeUrl, queryString);
            // Asks for context info, list data, available content types and folder content type
            // order in one call; a blank viewXml is sent as null.
            var requestBody = new ServiceTypes.Rest.Rldas.RequestBody(new ServiceTypes.Rest.Rldas.RenderParameters
            {
                RenderOptions = RenderOption.ContextInfo | RenderOption.ListData | RenderOption.AvailableContentTypes | RenderOption.FolderContentTypeOrder,
                FolderServerRelativeUrl = folderServerRelativeUrl,
                ViewXml = string.IsNullOrWhiteSpace(viewXml) ? null : viewXml
            });

            results = RequestHelper.GetJsonPostRequestData<ServiceTypes.Rest.Rldas.RenderResults>(endpoint, webUrl, requestBody.ToString(), false, requestId);

            // Removes that View parameter text from the paging links and collapses the "&&" it
            // leaves behind, so the links can be passed back in as query strings.
            if (!string.IsNullOrWhiteSpace(results.ListData.PrevHref)) results.ListData.PrevHref = results.ListData.PrevHref.Replace("View=00000000-0000-0000-0000-000000000000", "").Replace("&&", "&");

            if (!string.IsNullOrWhiteSpace(results.ListData.NextHref))
            {
                results.ListData.NextHref = results.ListData.NextHref.Replace("View=00000000-0000-0000-0000-000000000000", "").Replace("&&", "&");

                // An empty page that has a next link is replaced by the next page; this repeats
                // through consecutive empty pages.
                if (results.ListData.Row.Count <= 0)
                {
                    return GetRenderListDataAsStream(webUrl, listServerRelativeUrl, viewXml, folderServerRelativeUrl,
                        results.ListData.NextHref, requestId);
                }
                else if (results.ListData.Row.Count < results.ListData.RowLimit)
                {
                    // A short page is topped up with the next page's rows and takes over that
                    // page's NextHref; with RowLimit 30, a 12-row page followed by a full page
                    // gives 42 rows, so the result can exceed RowLimit, and recursion depth grows
                    // with each short page.
                    var nextResults = GetRenderListDataAsStream(webUrl, listServerRelativeUrl, viewXml, folderServerRelativeUrl,
                        results.ListData.NextHref, requestId);

                    results.ListData.NextHref = nextResults.ListData.NextHref;
                    results.ListData.Row.AddRange(nextResults.ListData.Row);
                }
            }

            return results;
        }
    }
}
