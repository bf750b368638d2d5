/*
 * Reads hub site data from the SharePoint REST HubSites endpoint and from search, to list and
 * count hub sites, resolve hub ids and find the site collections tied to a hub. The internal entry
 * points delegate to two private workers: GetHubSites builds an OData request filtered by parent
 * hub and optional title filters, then passes the response through FilterHubSiteResults, which may
 * cross-check ids against a search refiner; GetSitesForHub builds a search query on DepartmentId.
 * The hub id list and the search refiner ids are cached in LocalServiceCache for one hour under
 * upper-cased URL keys, and only non-empty results are cached. Most methods catch exceptions, log
 * them with a per-call request id and return an empty list, null or Guid.Empty, while the list
 * methods throw a FaultException when a result exceeds NodestoTrigger and showAll is false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.ServiceModel;
using System.Threading.Tasks;
using RallaVik.DMF.LocalService.Service;
using RallaVik.DMF.ServiceTypes.DataContracts;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.ServiceTypes.Rest.Search;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Utilities;

namespace RallaVik.DMF.LocalService.Utilities
{
    internal static class HubSiteUtility
    {
        /// <summary>
        /// Passes showAll true, so the size check never throws, and countOnly true, so search
        /// returns a single row; the value returned is the total count reported by search, not the
        /// number of rows fetched.
        /// </summary>
        internal static int GetSitesCountForHub(string serverUrl, Guid hubSiteId, string filter)
        {
            return GetSitesForHub(serverUrl, hubSiteId, true, filter, true).Item2;
        }

        /// <summary>
        /// With showAll false this throws a FaultException when more sites match than
        /// NodestoTrigger allows.
        /// </summary>
        internal static IList<miveRenSite> GetSitesForHub(string serverUrl, Guid hubSiteId, bool showAll, string filter)
        {
            return GetSitesForHub(serverUrl, hubSiteId, showAll, filter, false).Item1;
        }

        /// <summary>
        /// Selects only the ID column, since only the count is used, and applies no NodestoTrigger
        /// limit; clearCache reaches only the search id cache used when FilterGroupsUsingSearch is
        /// set.
        /// </summary>
        internal static int GetHubSitesCount(string webUrl, Guid parentHubSiteId, string filter, bool clearCache)
        {
            return GetHubSites(webUrl, parentHubSiteId, filter, new[] { "ID" }, clearCache).Count;
        }

        /// <summary>
        /// Selects the full column set and never clears the cache; for example, with NodestoTrigger
        /// 100, 120 hubs and showAll false it throws, while 100 hubs are returned.
        /// </summary>
        internal static IList<HubSite> GetHubSites(string webUrl, Guid parentHubSiteId, string filter, bool showAll)
        {
            var results = GetHubSites(webUrl, parentHubSiteId, filter, new[] { "Description", "ID", "SiteId", "SiteUrl", "Title" }, false);
            if (showAll || results.Count <= DMFUtilities.DMFSettings.Current.NodestoTrigger.Value)
            {
                return results;
            }
            throw new FaultException<WebTimeOutFault>
            (
                new WebTimeOutFault("Too many HubSites", webUrl, results.Count),
                new FaultReason("More than " + DMFUtilities.DMFSettings.Current.NodestoTrigger.Value + " sites at this location")
            );
        }

        /// <summary>
        /// Returns every hub's ID and ParentHubSiteId for the web, served from the cache unless
        /// clearCache forces a refetch; on any failure it logs and returns an empty list.
        /// </summary>
        internal static async Task<IList<HubSiteIdInfo>> GetAllHubSiteIdsAsync(string webUrl, bool clearCache)
        {
            var requestId = Guid.NewGuid();
            try
            {
                // clear the cache if requested to do so
                var restUrl = $"{webUrl}/_api/HubSites?$select=ID,ParentHubSiteId";
                // Upper-casing the key lets URLs that differ only in case share one cache entry.
                var cacheKey = restUrl.ToUpperInvariant();
                if (LocalServiceCache.Default.TryGetValue(cacheKey, out IList<HubSiteIdInfo> hubs))
                {
                    if (!clearCache)
                    {
                        return hubs;
                    }
                    LocalServiceCache.Default.Remove(cacheKey);
                }

                // A null response or a null results collection both become an empty list, so
                // callers never see null.
                var results = (await RequestHelper.GetJsonRequestDataAsync<HubSiteIds>(restUrl, webUrl, false, requestId) ?? new HubSiteIds()).results ?? new List<HubSiteIdInfo>();

                // Empty results are not cached, so the next call asks the server again instead of
                // holding an empty answer for an hour.
                if (results.Any())
                {
                    LocalServiceCache.Default.Set(cacheKey, results, DateTimeOffset.Now.AddHours(1));
                }

                return results;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Url:{webUrl} RequestId:{requestId} Exception:{ex}");
                return new List<HubSiteIdInfo>();
            }
        }

        /// <summary>
        /// Returns null, not an empty object, when the request fails, so callers must check for
        /// null.
        /// </summary>
        internal static HubSite GetHubSiteById(string webUrl, Guid hubSiteId)
        {
            var requestId = Guid.NewGuid();
            try
            {
                // just in case URL ends with trailing slash
                webUrl = webUrl.TrimEnd('/');
                return RequestHelper.GetJsonRequestData<HubSite>
                (
                    $"{webUrl}/_api/HubSites/GetById?hubSiteId='{hubSiteId}'&$select=Description,ID,Title,SiteUrl",
                    webUrl,
                    false,
                    requestId
                );
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Exception retrieving Hub Site By ID:{hubSiteId} for webUrl:{webUrl}. RequestId:{requestId} Exception:{ex}");
                return null;
            }
        }

        /// <summary>
        /// Fetches several hubs in one request and returns them in the order of hubSiteIds; on
        /// failure it returns an empty list.
        /// </summary>
        internal static IList<HubSite> GetHubSitesByIds(string webUrl, IList<Guid> hubSiteIds)
        {
            var requestId = Guid.NewGuid();
            try
            {
                // just in case URL ends with trailing slash
                webUrl = webUrl.TrimEnd('/');
                var properties = string.Join(",", new[] { "Description", "ID", "SiteId", "SiteUrl", "Title" });
                // For ids A and B the join gives "A' or ID eq guid'B", and the next line wraps it
                // as "ID eq guid'A' or ID eq guid'B'".
                var ids = string.Join("' or ID eq guid'", hubSiteIds);
                ids = $"ID eq guid'{ids}'";
                var results = (RequestHelper.GetJsonRequestData<HubSites>($"{webUrl}/_api/HubSites?$select={properties}&$filter={ids}", webUrl, false, requestId) ?? new HubSites()).results ?? new List<HubSite>();

                // use the input collection to match the order of the results by id
                var returnData = new List<HubSite>();
                // Walking the input list rather than the response keeps the caller's order, and an
                // id given twice yields the same hub twice.
                foreach (var id in hubSiteIds)
                {
                    // A requested id missing from the response is skipped, so the hubs that were
                    // found are still returned.
                    var result = results.FirstOrDefault(h => h.ID == id);
                    if (result == null)
                    {
                        continue;
                    }
                    returnData.Add(result);
                }

                return returnData;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Exception retrieving Hub Sites for webUrl:{webUrl}. RequestId:{requestId} Exception:{ex}");
                return new List<HubSite>();
            }
        }

        /// <summary>
        /// Returns Guid.Empty when the URL cannot be mapped to a web, when the site reports no hub,
        /// or when the request fails.
        /// </summary>
        internal static Guid GetHubSiteId(string url)
        {
            var requestId = Guid.NewGuid();
            try
            {
                // cannot use url as is since it may be a site url
                var webUrl = LocalDMFService.Current.GetWebUrlFromUrl(url);
                if (string.IsNullOrWhiteSpace(webUrl))
                {
                    DMFUtilities.Trace.WriteWarning($"Could not get WebUrl for url:{url}");
                    return Guid.Empty;
                }
                var siteInfo = RequestHelper.GetJsonRequestData<Site>($"{webUrl}/_api/site?$select=HubSiteId", webUrl, false, requestId);
                return siteInfo?.HubSiteId ?? Guid.Empty;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"RequestId:{requestId} Exception:{ex}");
                return Guid.Empty;
            }
        }

        /// <summary>
        /// Uses the cached id list, and the result starts with parentHubSiteId itself, followed by
        /// its descendants.
        /// </summary>
        internal static async Task<IList<Guid>> GetAllChildHubSiteIdsAsync(string webUrl, Guid parentHubSiteId)
        {
            var hubs = await GetAllHubSiteIdsAsync(webUrl, false);
            var ids = new List<Guid>();
            GetHubSiteIdsForAllChildHubSites(ids, hubs, new [] { parentHubSiteId });
            return ids;
        }

        /// <summary>
        /// Callers choose the columns through selectQueryParameter; the result is deduplicated,
        /// title-filtered and sorted by Title, or empty if anything throws.
        /// </summary>
        private static IList<HubSite> GetHubSites(string webUrl, Guid parentHubSiteId, string filter, IReadOnlyCollection<string> selectQueryParameter, bool clearCache)
        {
            var requestId = Guid.NewGuid();
            try
            {
                // just in case URL ends with trailing slash
                webUrl = webUrl.TrimEnd('/');
                var selects = string.Join(",", selectQueryParameter);
                var siteGroupingOptions = DMFUtilities.ServerCollection.Current[webUrl].SiteGroupingOptions;
                // With UseServerSideFiltering set, title filters are also sent in the OData query;
                // otherwise only the client-side pass after the request applies them.
                var searchTitlesOnly = siteGroupingOptions.HasFlag(ServiceTypes.SiteGrouping.UseServerSideFiltering);
                var requestUrl = $"{webUrl}/_api/HubSites?$select={selects}&$filter=ParentHubSiteId eq guid'{parentHubSiteId}'";
                var titleFilters = DMFUtilities.StringUtils.GetPipeSeparatedTrimmedSplitCollection(filter);
                if (titleFilters.Any() && searchTitlesOnly)
                {
                    // Each filter has single quotes doubled for OData and is then escaped for the
                    // URL, and the terms are joined with "or", so "Sales|Bob's" becomes
                    // substringof tests for Sales and Bob''s on Title.
                    var tf = string.Join(" or ", titleFilters.Select(f => "(substringof('" + DMFUtilities.UrlUtility.EscapeReservedUrlComponentCharacters(f.Replace("'", "''")) + "',Title) eq true)"));
                    requestUrl = $"{webUrl}/_api/HubSites?$select={selects}&$filter=(ParentHubSiteId eq guid'{parentHubSiteId}') and ({tf})";
                }

                var results = RequestHelper.GetJsonRequestData<HubSites>(requestUrl, webUrl, false, requestId) ?? new HubSites();
                // Title filters are applied again on the client whatever the server did, and the
                // final order is by Title.
                return FilterHubSiteResults(webUrl, titleFilters, results, clearCache).OrderBy(o => o.Title).ToList();
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Exception retrieving Hub Sites for webUrl:{webUrl}. RequestId:{requestId} Exception:{ex}");
                return new List<HubSite>();
            }
        }

        /// <summary>
        /// Returns the matching sites together with the total count reported by search; countOnly
        /// limits the request to one row because only the count is wanted.
        /// </summary>
        private static (IList<miveRenSite>, int) GetSitesForHub(string serverUrl, Guid hubSiteId, bool showAll, string filter, bool countOnly)
        {
            var request = new SearchRequestUrl(serverUrl) { AllowCustomResultSources = true };
            if (countOnly)
            {
                request.RowLimit = 1;
            }

            var titleFilters = DMFUtilities.StringUtils.GetPipeSeparatedTrimmedSplitCollection(filter);
            // For filters "a|b" this gives "(P:a OR P:b)", with P being request.FilterProperty and
            // each term passed through EnsureFilterStar.
            var titleFilterString = !titleFilters.Any() ? string.Empty : $"({string.Join(" OR ", titleFilters.Select(f => request.FilterProperty + ":" + LocalDMFService.EnsureFilterStar(f)))})";

            if (hubSiteId != Guid.Empty)
            {
                // The triple braces in the interpolated string produce a literal {guid}, so the
                // query reads DepartmentId:"{id}"; TrimStart drops the leading space when there
                // was no title filter.
                titleFilterString += $" DepartmentId:\"{{{hubSiteId}}}\"";
                titleFilterString = titleFilterString.TrimStart(' ');
            }
            else
            {
                // exclude sites without hub assigned when a valid id is not supplied.
                request.RefinementFilters = "NOT(DepartmentId:string(\"{*\",linguistics=off))";
            }
            request.FilterQuery = titleFilterString;

            var results = LocalDMFService.GetSiteCollectionsUsingSearch(serverUrl, request.ToString(), showAll, countOnly, out var count);
            // Search rows are kept only when HubSiteId equals hubSiteId, which for Guid.Empty
            // means only sites whose HubSiteId is empty.
            var sites = (results ?? new List<miveRenSite>()).Where(s => s != null && s.HubSiteId == hubSiteId).ToList();
            // The limit is checked on the filtered list, not on the count from search.
            if (!showAll && sites.Count > DMFUtilities.DMFSettings.Current.NodestoTrigger.Value)
            {
                throw new FaultException<WebTimeOutFault>
                (
                    new WebTimeOutFault("Too many sites", serverUrl, sites.Count),
                    new FaultReason("More than " + DMFUtilities.DMFSettings.Current.NodestoTrigger.Value + " sites at this location")
                );
            }
            return (sites, count);
        }

        /// <summary>
        /// Collects the distinct DepartmentId values found by search and caches them per server for
        /// one hour; on failure it logs and returns an empty list that is not cached.
        /// </summary>
        private static IEnumerable<Guid> GetHubSiteIdsUsingSearch(string serverUrl, bool clearCache)
        {
            try
            {
                var cacheKey = "HubSiteIdsSearchResult:" + serverUrl.ToUpperInvariant();
                if (LocalServiceCache.Default.TryGetValue(cacheKey, out IList<Guid> results))
                {
                    if (!clearCache)
                    {
                        return results;
                    }
                    LocalServiceCache.Default.Remove(cacheKey);
                }

                // RowLimit 0 returns no result rows; the ids are read only from the DepartmentId
                // refiner, which the Refiners setting asks to return up to 5000 entries.
                var request = new SearchRequestUrl(serverUrl) { AllowCustomResultSources = true, SelectProperties = "DepartmentId", CollapseSpecification = "DepartmentId:1", Refiners = "DepartmentId(filter=5000/1/*)", RowLimit = 0 };
                var data = RequestHelper.GetJsonRequestData<SearchResults>(request.ToString(), serverUrl);
                var returnData = GetHubSiteIdsFromSearchResults(data);
                if (returnData.Any())
                {
                    LocalServiceCache.Default.Set(cacheKey, returnData, DateTimeOffset.Now.AddHours(1));
                }
                return returnData;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                return new List<Guid>();
            }
        }

        /// <summary>
        /// Finds the DepartmentId refiner by case-insensitive name, strips the braces from each
        /// entry, and skips values that are blank, equal to Guid.Empty, not parseable as a Guid, or
        /// already collected.
        /// </summary>
        private static IList<Guid> GetHubSiteIdsFromSearchResults(SearchResults searchData)
        {
            var returnList = new List<Guid>();
            var empty = Guid.Empty.ToString();
            var refinementResults = searchData?.query?.PrimaryQueryResult?.RefinementResults?.Refiners?.results?.FirstOrDefault(n => n.Name.Equals("DepartmentId", StringComparison.OrdinalIgnoreCase))?.Entries?.results ?? new List<Entry>();
            foreach (var item in refinementResults)
            {
                try
                {
                    var refinementValue = item?.RefinementValue?.TrimStart('{')?.TrimEnd('}') ?? string.Empty;
                    var isEmpty = string.IsNullOrWhiteSpace(refinementValue) || refinementValue.Equals(empty, StringComparison.OrdinalIgnoreCase);
                    if (isEmpty)
                    {
                        continue;
                    }

                    var success = Guid.TryParse(refinementValue, out var hubSiteId);
                    if (!success)
                    {
                        continue;
                    }

                    var isDuplicate = returnList.Contains(hubSiteId);
                    if (isDuplicate)
                    {
                        continue;
                    }

                    returnList.Add(hubSiteId);
                }
                catch (Exception ex)
                {
                    // A failure on one entry is logged as a warning and the loop goes on with the
                    // next entry.
                    DMFUtilities.Trace.WriteWarning($"Exception occurred while trying to process search data: {ex}");
                }
            }

            return returnList;
        }

        // HubSite result set is filtered to remove orphaned sites.
        private static IEnumerable<HubSite> FilterHubSiteResults(string webUrl, IList<string> titleFilters, HubSites hubSites, bool clearCache)
        {
            // A server configured with FilterGroupsUsingSearch keeps only hubs that search also
            // reports; without a server entry or without that flag, the REST results are filtered
            // locally.
            var server = DMFUtilities.ServerCollection.Current[webUrl];
            if (server != null && server.SiteGroupingOptions.HasFlag(ServiceTypes.SiteGrouping.FilterGroupsUsingSearch))
            {
                return FilterHubSiteResultsUsingSearch(webUrl, titleFilters, hubSites, clearCache);
            }

            var hubList = new List<HubSite>();
            foreach (var hub in hubSites.results)
            {
                // 1) Remove orphaned hub sites, i.e. the id is null due to the deleted site and/or null site url.
                if (hub.ID == Guid.Empty)
                {
                    DMFUtilities.Trace.WriteInformation("Orphaned HubSite removed. HubTitle:" + hub.Title + " Url:" + hub.SiteUrl);
                    continue;
                }

                // 2) Filter out hubs with titles that don't match entries in titleFilters
                // This is a workaround for the unsupported substringof in child queries.
                var isUnique = !hubList.Any(h => h.ID == hub.ID);
                if (!isUnique)
                {
                    continue;
                }

                // A hub passes when there are no filters or when its title contains any filter,
                // ignoring case; "fin" matches "Finance".
                var isValid = !titleFilters.Any() || titleFilters.Any(t => hub.Title.IndexOf(t, StringComparison.OrdinalIgnoreCase) >= 0);
                if (isValid)
                {
                    hubList.Add(hub);
                }
            }
            return hubList;
        }

        /// <summary>
        /// Walks the ids reported by search, so a hub returned by REST but unknown to search is
        /// dropped, and a search id with no REST hub is skipped.
        /// </summary>
        private static IEnumerable<HubSite> FilterHubSiteResultsUsingSearch(string webUrl, IList<string> titleFilters, HubSites hubSites, bool clearCache)
        {
            var hubList = new List<HubSite>();
            // The search cache is keyed by the server URL derived from webUrl, so every web on the
            // same server shares one entry.
            var searchHubIds = GetHubSiteIdsUsingSearch(DMFUtilities.UrlUtility.GetServerUrlFromUrl(webUrl), clearCache);
            foreach (var id in searchHubIds)
            {
                // 1) Remove orphaned hub sites, i.e. the id is null due to the deleted site and/or null site url.
                if (id == Guid.Empty)
                {
                    continue;
                }

                var hub = hubSites.results.FirstOrDefault(h => h.ID == id);
                if (hub == null)
                {
                    continue;
                }

                var isUnique = !hubList.Any(h => h.ID == id);
                if (!isUnique)
                {
                    continue;
                }

                // This is a workaround for the unsupported substringof in child queries.
                var isValid = !titleFilters.Any() || titleFilters.Any(t => hub.Title.IndexOf(t, StringComparison.OrdinalIgnoreCase) >= 0);
                if (isValid)
                {
                    hubList.Add(hub);
                }
            }
            return hubList;
        }

        /// <summary>
        /// Adds each parent id, then recurses into the hubs whose ParentHubSiteId equals it, depth
        /// first; with parent P whose children are A and B, and C a child of A, the result is P, A,
        /// C, B.
        /// </summary>
        private static void GetHubSiteIdsForAllChildHubSites(ICollection<Guid> results, IList<HubSiteIdInfo> hubs, IEnumerable<Guid> parentIds)
        {
            foreach (var parentId in parentIds)
            {
                results.Add(parentId);
                var resultsEx = hubs.Where(x => x.ParentHubSiteId == parentId).ToList();
                if (resultsEx.Any())
                {
                    GetHubSiteIdsForAllChildHubSites
                    (
                        results,
                        hubs,
                        resultsEx.Select(x => x.ID).ToList()
                    );
                }
            }
        }
    }
}
