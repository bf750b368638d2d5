/*
 * Finds and describes SharePoint site collections, hub sites, personal sites and document
 * libraries, and turns each answer into miveRenSite, miveRenWeb or miveRenList objects.
 * Search-based calls build a SearchRequestUrl and hand it to GetSiteCollectionsUsingSearch, and
 * ProcessSiteCollectionSearchData turns the raw rows into lite sites, using
 * TryGetSearchResultKeyValue for each cell. GetSite reads one site over REST and, for SharePoint
 * Online servers that are not lite, replaces its change tokens with the one from GetWebChanges.
 * GetSites, GetSitesFiltered and the list methods parse XML returned by DMFServiceWrapper. The hub
 * methods hand their arguments unchanged to HubSiteUtility.
 */
using ServerUtils = DMFUtilities.ServerUtils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using DMFUtilities;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.SharePoint.WebServices.DMF;

namespace RallaVik.DMF.LocalService.Service
{
    public partial class LocalDMFService : ILocalDMFService, ILocalDMFServiceNoCallBack, IRegistryServices, IRegistryServicesNoCallBack
    {
        #region Common

        /// <summary>
        /// Appends one lite miveRenSite per distinct site row to the caller's list. Because the
        /// duplicate check reads that list, sites already present before the call also suppress
        /// matching rows.
        /// </summary>
        private static void ProcessSiteCollectionSearchData(ServiceTypes.Rest.Search.SearchResults searchData, List<miveRenSite> sites)
        {
            // The chain down to the rows is walked outside the per-row try, so a null anywhere in
            // it throws to the caller instead of being logged.
            foreach (var row in searchData.query.PrimaryQueryResult.RelevantResults.Table.Rows.results)
            {
                // The try covers one row at a time: a bad row is logged and skipped, and later
                // rows are still processed. A bad row could be one whose WebId is not a GUID,
                // which makes new Guid throw.
                try
                {
                    // ToDictionary throws if a row repeats a key; the catch below then drops that
                    // whole row.
                    var cells = ((IEnumerable<ServiceTypes.Rest.KeyValue>)row.Cells.results).ToDictionary(item => item.Key, item => item.Value);
                    // Only rows whose contentclass equals STS_Site exactly (an ordinal,
                    // case-sensitive match) become sites; every other kind of result is passed
                    // over.
                    if (!TryGetSearchResultKeyValue(cells, "contentclass", out var contentclass) || !contentclass.Equals("STS_Site"))
                        continue;
                    // WebId, SiteId, Title and OriginalPath are required: a missing or empty value
                    // makes TryGetSearchResultKeyValue return false, and the row is skipped.
                    if (!TryGetSearchResultKeyValue(cells, "WebId", out var webId))
                        continue;
                    if (!TryGetSearchResultKeyValue(cells, "SiteId", out var siteId))
                        continue;
                    if (!TryGetSearchResultKeyValue(cells, "Title", out var title))
                        continue;
                    if (!TryGetSearchResultKeyValue(cells, "OriginalPath", out var path))
                        continue;
                    // Description and WebTemplate are optional and fall back to an empty string
                    // and "STS".
                    if (!TryGetSearchResultKeyValue(cells, nameof(miveRenSite.Description), out var description))
                        description = string.Empty;
                    if (!TryGetSearchResultKeyValue(cells, nameof(miveRenSite.WebTemplate), out var webTemplate))
                        webTemplate = "STS";
                    // DepartmentId may come wrapped in braces, such as "{guid}", so the braces are
                    // trimmed before parsing. If the key is absent or the text does not parse,
                    // HubSiteId is Guid.Empty.
                    var hubSiteId = TryGetSearchResultKeyValue(cells, "DepartmentId", out var hubSiteIdString) && Guid.TryParse(hubSiteIdString.TrimStart('{').TrimEnd('}'), out var guidValue) ? guidValue : Guid.Empty;

                    var uri = UrlUtility.CreateUri(path);
                    // The trailing slash is removed so that "/sites/a/" and "/sites/a" give the
                    // same key. The next line compares keys ignoring case, so the second of two
                    // such rows is dropped.
                    var url = UrlUtility.GetUriString(uri).TrimEnd('/');
                    if (sites.Any(s => s.FullPathString.Equals(url, StringComparison.OrdinalIgnoreCase)))
                        continue;

                    // The root web is built only from search fields: empty change tokens,
                    // EmptyMask permissions and IsLite true.
                    var rootweb = new miveRenWeb
                    {
                        ID = new Guid(webId),
                        SiteID = new Guid(siteId),
                        FullPathString = url,
                        DisplayText = title,
                        Description = description,
                        Children = 1,
                        ChangeToken = string.Empty,
                        SiteChangeToken = string.Empty,
                        EffectiveBasePermissions = SPBasePermissions.EmptyMask,
                        IsLite = true
                    };
                    // ID and HubSiteId are set by the object initializer after the constructor
                    // runs, so these values win over anything the constructor assigns.
                    var site = new miveRenSite(uri, title, -1, SPBasePermissions.EmptyMask, rootweb,
                        webTemplate, true) { ID = new Guid(siteId), HubSiteId = hubSiteId };
                    sites.Add(site);
                }
                catch (Exception ex)
                {
                    // The full exception text, stack included, is logged; the row produces no
                    // site.
                    Trace.WriteError($"Exception occurred while trying to process search data: {ex}");
                }
            }
        }

        /// <summary>
        /// Returns true only when the key exists and its value is neither null nor empty. On every
        /// return path, value is non-null. Any exception, such as one from a null collection, is
        /// logged as information and treated as an absent key.
        /// </summary>
        private static bool TryGetSearchResultKeyValue(IDictionary<string, string> collection, string key, out string value)
        {
            try
            {
                if (!collection.ContainsKey(key))
                {
                    Trace.WriteInformation("Collection does not contain key " + key);
                    value = string.Empty;
                    return false;
                }

                value = collection[key] ?? string.Empty;
                return !string.IsNullOrEmpty(value);
            }
            catch (Exception ex)
            {
                Trace.WriteInformation(ex.Message);
                value = string.Empty;
                return false;
            }
        }
        #endregion

        #region Sites
        /// <summary>
        /// Turns the given URL into its web URL, then asks the REST site endpoint for the Id alone.
        /// Any failure, whether in URL resolution or in the request, yields Guid.Empty.
        /// </summary>
        public Guid GetSiteCollectionId(string url)
        {
            try
            {
                var webUrl = GetWebUrlFromUrl(url);
                return RequestHelper.GetJsonRequestData<Site>(webUrl + "/_api/site?$select=Id", webUrl).Id;
            }
            catch { return Guid.Empty; }
        }

        /// <summary>
        /// Builds a lite site and root web from one REST site request. Permissions are decoded from
        /// the root web's High and Low mask halves. Change tokens are taken from the REST response
        /// unless the SharePoint Online branch below replaces them.
        /// </summary>
        public miveRenSite GetSite(string webUrl)
        {
            // A new request id is created for each call.
            var restSite = SharePointRESTData.GetSite(webUrl, Guid.NewGuid());

            var uri = UrlUtility.CreateUri(restSite.RootWeb.Url);
            var url = UrlUtility.GetUriString(uri);
            var permissions = ServiceUtils.GetPermissionsFromMask(restSite.RootWeb.EffectiveBasePermissions.High,
                restSite.RootWeb.EffectiveBasePermissions.Low);

            var siteRootweb = new miveRenWeb
            {
                ID = restSite.RootWeb.Id,
                SiteID = restSite.Id,
                FullPathString = url,
                DisplayText = restSite.RootWeb.Title,
                Description = restSite.RootWeb.Description,
                Children = -1,
                ChangeToken = restSite.RootWeb?.CurrentChangeToken?.StringValue ?? string.Empty,
                SiteChangeToken = restSite.CurrentChangeToken?.StringValue ?? string.Empty,
                EffectiveBasePermissions = permissions,
                IsLite = true
            };

            var site = new miveRenSite(uri, restSite.RootWeb.Title, -1, permissions, siteRootweb,
                restSite.RootWeb.WebTemplate, true)
            {
                HubSiteId = restSite.HubSiteId,
                ChangeToken = restSite.CurrentChangeToken?.StringValue ?? string.Empty,
                ID = restSite.Id
            };

            // The server lookup uses the server part of webUrl. A server missing from
            // ServerCollection gives null here, and the site then returns with its REST tokens.
            var serverUrl = UrlUtility.GetServerUrlFromUrl(webUrl);
            var server = ServerCollection.Current[serverUrl];
            var serverBuild = ServerCollection.GetServerBuildType(serverUrl);

            // The extra change query runs only for SharePoint Online servers that are known and
            // not lite.
            if (server == null || serverBuild != ServerBuildType.SharePointOnline || server.IsLiteServer)
                return site;

            // If the change answer has no changetoken attribute, including when it is null, the
            // tokens from REST are kept.
            var siteChange = GetWebChanges(webUrl, restSite.Id, restSite.RootWeb.Id);
            var changeToken = siteChange?.Attribute("changetoken");
            if (changeToken == null)
                return site;

            // The single token from the change answer is written to the site and to both root web
            // tokens, so the three stay equal.
            site.ChangeToken = changeToken.Value;
            siteRootweb.SiteChangeToken = site.ChangeToken;
            siteRootweb.ChangeToken = site.ChangeToken;
            return site;
        }

        /// <summary>
        /// Uses the Search service to return the list of site collections
        /// </summary>
        /// <param name="serverUrl"></param>
        /// <param name="showAll"></param>
        /// <param name="filter"></param>
        /// <param name="totalSites">Out parameter containing the total of sites</param>
        /// <returns></returns>
        public IList<miveRenSite> GetSitesUsingSearch(string serverUrl, bool showAll, string filter, out int totalSites)
        {
            // The null-forgiving operator only silences the compiler: if the setting is null,
            // .Value throws InvalidOperationException.
            var mySitesUserOption = DMFSettings.Current.AutoFilterPersonalSites!.Value;

            // For OneDrive URLs, any option other than AllSites replaces the search with the
            // personal-site lookup, and totalSites becomes that list's count.
            if (ServerUtils.IsOneDrive(serverUrl) && (mySitesUserOption != (int)MySitesOptions.AllSites))
            {
                // Get MySites for the current user
                var mySites = GetMySites(serverUrl, mySitesUserOption);
                totalSites = mySites.Count; ;
                return mySites;
            }
            // The filter is split on pipes and trimmed. Each term becomes FilterProperty:term
            // after EnsureFilterStar, and the terms are ORed together. For example, with terms hr
            // and fin and X standing for FilterProperty, FilterQuery is (X:"hr*" OR X:"fin*"),
            // with each term passed through the escape.
            var filterCollection = StringUtils.GetPipeSeparatedTrimmedSplitCollection(filter);
            var requestUrl = new SearchRequestUrl(serverUrl) { AllowCustomResultSources = true };
            if (filterCollection.Any())
            {
                var filters = filterCollection.Select(f => requestUrl.FilterProperty + ":" + EnsureFilterStar(f));
                requestUrl.FilterQuery = "(" + string.Join(" OR ", filters) + ")";
            }
            // Here the fourth argument is false; the count-only callers below pass true.
            var sites = GetSiteCollectionsUsingSearch(serverUrl, requestUrl.ToString(), showAll, false, out totalSites);
            return sites;
        }

        /// <summary>
        /// This method and the hub methods after it add no logic; arguments and results pass
        /// through HubSiteUtility unchanged.
        /// </summary>
        public int GetSitesCountForHub(string serverUrl, Guid hubSiteId, string filter)
        {
            return HubSiteUtility.GetSitesCountForHub(serverUrl, hubSiteId, filter);
        }

        public IList<miveRenSite> GetSitesForHub(string serverUrl, Guid hubSiteId, bool showAll, string filter)
        {
            return HubSiteUtility.GetSitesForHub(serverUrl, hubSiteId, showAll, filter);
        }

        public int GetHubSitesCount(string webUrl, Guid parentHubSiteId, string filter, bool clearCache)
        {
            return HubSiteUtility.GetHubSitesCount(webUrl, parentHubSiteId, filter, clearCache);
        }

        public IList<HubSite> GetHubSites(string webUrl, Guid parentHubSiteId, string filter, bool showAll)
        {
            return HubSiteUtility.GetHubSites(webUrl, parentHubSiteId, filter, showAll);
        }

        public HubSite GetHubSiteById(string webUrl, Guid hubSiteId)
        {
            return HubSiteUtility.GetHubSiteById(webUrl, hubSiteId);
        }

        public IList<HubSite> GetHubSitesByIds(string webUrl, IList<Guid> hubSiteIds)
        {
            return HubSiteUtility.GetHubSitesByIds(webUrl, hubSiteIds);
        }

        public Guid GetHubSiteId(string url)
        {
            return HubSiteUtility.GetHubSiteId(url);
        }

        /// <summary>
        /// Returns the current user's Mysite and the users Peers and their mysites
        /// </summary>
        private List<miveRenSite> GetMySites(string serverUrl, int mySitesUserOption)
        {
            var result = new List<miveRenSite>();
            
            // Get the current user's mysite
            if (mySitesUserOption != (int)MySitesOptions.AllSites)
            {
                var mySite = GetMyPersonalSite(serverUrl);
                if (mySite != null)
                    result.Add(mySite);
            }

            // Get the peers' Mysites
            if (mySitesUserOption == (int)MySitesOptions.MySiteAndPeersSites)
            {
                result.AddRange(GetPeerSites(serverUrl));
                result.Sort((s1, s2) => string.Compare(s1.DisplayText, s2.DisplayText, StringComparison.CurrentCultureIgnoreCase));
            }
            return result;
        }
        
        /// <summary>
        /// Get the current user's MySite personal-site
        /// </summary>
        private miveRenSite GetMyPersonalSite(string serverUrl)
        {
            // The request id is sent with the request and also written in the error log line, so
            // the two can be matched.
            var requestID = Guid.NewGuid();

            try
            {
                // The trailing slash is trimmed so the appended API path has exactly one slash.
                serverUrl = serverUrl.TrimEnd('/');
                var person = RequestHelper.GetJsonRequestData<PersonProperties>(serverUrl + "/_api/SP.UserProfiles.PeopleManager/GetMyProperties?$select=PersonalUrl", serverUrl, false, requestID);
                // The own site goes through the full GetSite path, so unlike the peer sites it
                // carries REST detail and change tokens.
                var site = GetSite(person.PersonalUrl.TrimEnd('/'));
                site.IsMySite = true;
                return site;
            }
            catch (Exception ex)
            {
                // Any failure, such as a null profile or an empty PersonalUrl, is logged and gives
                // null, which GetMySites skips.
                Trace.WriteError(string.Format("Could not retrieve Personal Site for server \"{0}\" \tRequestId:{1} \tException Message:{2}", serverUrl, requestID, ex.Message));
                return null;
            }
        }

        /// <summary>
        /// Get the site collections for the users that are in the My Peers list
        /// </summary>
        private List<miveRenSite> GetPeerSites(string serverUrl)
        {
            // If the followers request fails, the error is logged and whatever was collected so
            // far, usually an empty list, is returned.
            var requestID = Guid.NewGuid();
            var sites = new List<miveRenSite>();
            try
            {
                serverUrl = serverUrl.TrimEnd('/');
                var followers = RequestHelper.GetJsonRequestData<Followers>(serverUrl + "/_api/SP.UserProfiles.PeopleManager/getmyfollowers?$select=DisplayName,PersonalUrl", serverUrl, false, requestID);
                foreach (var result in followers.results)
                {
                    try // Within a try/catch, because users can sometimes have a PersonalUrl that is invalid and this can cause issues when getting the Personal Sites
                    {
                        // new Uri throws for a malformed PersonalUrl. The inner catch logs it as a
                        // warning and moves on to the next follower.
                        var uri = new Uri(result.PersonalUrl);
                        // Entries whose path ends in .aspx are skipped rather than added as sites.
                        if (uri.LocalPath.EndsWith(".aspx", StringComparison.OrdinalIgnoreCase)) continue;
                        // Peer sites are built from the URL and display name alone, with no REST
                        // request, and are marked as personal sites using template SPSPERS.
                        sites.Add(new miveRenSite(result.PersonalUrl, result.DisplayName) { IsMySite = true, WebTemplate = "SPSPERS"});
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteWarning(ex.ToString());
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteError(string.Format("Could not retrieve peers Site for server \"{0}\" \tRequestId:{1} \tException Message:{2}", serverUrl, requestID, ex.Message));
            }

            return sites;
        }

        /// <summary>
        /// Returns the count of site collections found by search for the given filter.
        /// </summary>
        public int GetSiteCountUsingSearch(string serverUrl, string filter)
        {
            // Only the total count is read, so one row and two select properties are requested,
            // and the returned list is discarded.
            filter = EnsureFilterStar(filter);
            var requestUrl = new SearchRequestUrl(serverUrl)
            {
                AllowCustomResultSources = true,
                Filter = filter,
                RowLimit = 1,
                SelectProperties = "Title,Path"
            };
            _ = GetSiteCollectionsUsingSearch(serverUrl, requestUrl.ToString(), false, true, out var count);
            return count;
        }

        /// <summary>
        /// Plain terms get a trailing wildcard and quotes: "hr" becomes "\"hr*\"" after escaping.
        /// Terms that already hold * or %2A are only escaped. A null or empty filter skips the
        /// wrapping and is passed straight to the escape.
        /// </summary>
        internal static string EnsureFilterStar(string filter)
        {
            return !string.IsNullOrEmpty(filter) && !filter.Contains("*") && !filter.Contains("%2A")
                ? "\"" + SPOUtility.EscapeReservedUriCharacters(filter) + "*\""
                : SPOUtility.EscapeReservedUriCharacters(filter);
        }

        /// <summary>
        /// A path counts as existing when search returns at least one hit for it. Any exception
        /// gives false, so a failed search and a missing path look the same.
        /// </summary>
        public bool CheckPathExistsUsingSearch(string serverUrl, string path)
        {
            try
            {
                var requestUrl = new SearchRequestUrl(serverUrl)
                {
                    Path = path,
                    RowLimit = 1,
                    SelectProperties = "Title,Path"
                };
                GetSiteCollectionsUsingSearch(serverUrl, requestUrl.ToString(), false, true, out var count);
                return count > 0;
            }
            catch { return false; }
        }

        /// <summary>
        /// Returns list of SharePoint site collections from sharepoint
        /// </summary>
        public IList<miveRenSite> GetSites(string webAppUrl)
        {
            // Unlike the search methods, this one logs failures and then rethrows them, so callers
            // see the exception.
            var sites = new List<miveRenSite>();

            try
            {
                var rootServerUrl = ServiceUtils.GetServerFromUrl(webAppUrl);
                var service = new DMFServiceWrapper(webAppUrl, rootServerUrl, 1);
                var xml = service.GetSiteCollections(webAppUrl);
                sites.AddRange(WebServiceProcessing.GetSites(xml));
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError("Get Sites failed - " + ex);
                throw;
            }

            return sites;
        }

        /// <summary>
        /// GetSitesFiltered returns site collections that contain a webTitle that contains the filter
        /// and urls that start with the urlFilter/ portion.
        /// </summary>
        public IList<miveRenSite> GetSitesFiltered(string webAppUrl, string filter, string urlFilter)
        {
            // The wrapper here gets the ServerCollection entry for webAppUrl, where GetSites
            // passes the result of GetServerFromUrl.
            var serverUrl = DMFUtilities.ServerCollection.Current[webAppUrl];
            var service = new DMFServiceWrapper(webAppUrl, serverUrl, 1);
            // Slashes are trimmed from both ends of urlFilter, which must therefore not be null.
            var xml = service.GetSiteCollectionsFiltered(webAppUrl, filter, urlFilter.Trim('/'));
            var result = new List<miveRenSite>();
            // Each sitecollection element must carry rootwebname, rootwebid and siteid attributes
            // and at least one web with siteaddress. If one is missing, .Value or First throws and
            // the whole call fails.
            var descendants = XDocument.Parse(xml.OuterXml).Descendants("sitecollection").Select(p => p);

            if (!descendants.Any()) return result;

            foreach (var item in descendants)
            {
                   var mySite = new miveRenSite
                    {
                        DisplayText = item.Attribute("rootwebname").Value,
                        Description = item.Attribute("description") != null ? item.Attribute("description").Value : string.Empty,
                        RootWebID = new Guid(item.Attribute("rootwebid").Value),
                        ID = new Guid(item.Attribute("siteid").Value),
                        FullPathString = item.Descendants("web").Attributes("siteaddress").First().Value
                    };
                    // The chtoken on sitecollection becomes the site's token, and the chtoken on
                    // the first web becomes the root web's token.
                    if (item.Attribute("chtoken") != null) mySite.ChangeToken = item.Attribute("chtoken").Value;
                    var children = item.Descendants("web").Attributes("children").FirstOrDefault();
                    if (children != null)
                    {
                        var intValue = 0L;

                        // Children is set only when the attribute parses as a long; otherwise the
                        // site keeps its default.
                        if (long.TryParse(children.Value, out intValue))
                            mySite.Children = intValue;
                    }

                    var effectivePermissions = item.Descendants("web").Attributes("effectivepermissions").FirstOrDefault();
                    // A missing or empty effectivepermissions attribute grants FullMask. Otherwise
                    // the text is parsed as a decimal UInt64 and cast, and non-numeric text throws
                    // FormatException.
                    mySite.EffectiveBasePermissions = effectivePermissions != null && !String.IsNullOrEmpty(effectivePermissions.Value)
                                                          ? (SPBasePermissions)Convert.ToUInt64(effectivePermissions.Value)
                                                          : SPBasePermissions.FullMask;

                    var changeToken = item.Descendants("web").Attributes("chtoken").FirstOrDefault();
                    string webChangeToken = changeToken != null ? changeToken.Value : string.Empty;

                    // The root web copies the site's fields but is marked IsLite false, unlike the
                    // root webs built by the search and REST paths.
                    mySite.RootWeb = new miveRenWeb
                    {
                        ID = mySite.RootWebID,
                        SiteID = mySite.ID,
                        FullPathString = mySite.FullPathString,
                        DisplayText = mySite.DisplayText,
                        Description = mySite.Description,
                        Children = mySite.Children,
                        ChangeToken = webChangeToken,
                        SiteChangeToken = mySite.ChangeToken,
                        EffectiveBasePermissions = mySite.EffectiveBasePermissions,
                        IsLite = false
                    };

                    result.Add(mySite);

            }
            return result;
        }

        #endregion

        #region Webs and Lists

        /// <summary>
        /// returns miveRenLists for a web
        /// </summary>
        /// <param name="parentWeb"></param>
        /// <returns></returns>
        public List<miveRenList> GetWebLists(miveRenWeb parentWeb)
        {
            var lists = new List<miveRenList>();
            var webNode = string.Empty;
            var serverUrl = DMFUtilities.UrlUtility.GetServerUrlFromUrl(parentWeb.FullPathString);
            var rootServerUrl = ServiceUtils.GetServerFromUrl(serverUrl);
            var service = new DMFServiceWrapper(parentWeb.FullPathString, rootServerUrl, 1);
            // The service is asked for the children of this web by site and web id. Every doclib
            // element in the reply becomes a list whose parent is parentWeb.
            var docLibs = service.GetChildrenOfCurrentWeb(parentWeb.SiteID.ToString(), parentWeb.ID.ToString(),
                                                          serverUrl);

            // The XPath "//doclib" matches doclib elements at any depth of the returned document.
            webNode = "//doclib";

            foreach (XmlNode childNode in docLibs.SelectNodes(webNode))
            {
                var mlist = new miveRenList(childNode, parentWeb);
                lists.Add(mlist);
            }
            return lists;
        }

        /// <summary>
        /// returns miveRenLists for a given site
        /// </summary>
        /// <param name="site"></param>
        /// <returns></returns>
        public List<miveRenList> GetSiteLists(miveRenSite site)
        {
            var lists = new List<miveRenList>();
            var webNode = "";
            var serverUrl = DMFUtilities.UrlUtility.GetServerUrlFromUrl(site.FullPathString);
            var service = new DMFServiceWrapper(site.FullPathString, ServiceUtils.GetServerFromUrl(serverUrl), 1);
            // Same as GetWebLists, but the site's RootWebID names the web, and each list gets the
            // site itself as its parent.
            var docLibs = service.GetChildrenOfCurrentWeb(site.ID.ToString(), site.RootWebID.ToString(), serverUrl);

            webNode = "//doclib";

            foreach (XmlNode childNode in docLibs.SelectNodes(webNode))
            {
                var childSite = new miveRenList(childNode, site);
                lists.Add(childSite);
            }
            return lists;
        }
        #endregion

        #region Site/Web Navigation

        /// <summary>
        /// returns a list of miveRenWebs and miveRenLists for the given miveRenSite
        /// </summary>
        public List<miveRenArtifact> GetSiteChildren(miveRenSite site, bool ignoreNodesToTrigger, bool getWebs, bool getLists)
        {
            // site.RootWeb must be set, because all work is delegated to the root web.
            return GetWebChildren(site.RootWeb, ignoreNodesToTrigger, getWebs, getLists);
        }

        /// <summary>
        /// returns a list of filtered nodes by content type
        /// </summary>
        public List<miveRenArtifact> GetSiteChildrenFiltered(miveRenSite site, string filter, string urlfilter, List<string> contentClassFilters)
        {
            // As above, filtering runs against the site's root web.
            return GetWebChildrenFiltered(site.RootWeb, filter, urlfilter, contentClassFilters);
        }

        /// <summary>
        /// returns a list of children for the given miveRenWeb that are not filtered out by contenttype
        /// </summary>
        public List<miveRenArtifact> GetWebChildrenFiltered(miveRenWeb parentWeb, string filter, string urlfilter, List<string> contentClassFilters)
        {
            // The result of ServerUtils.IsLite for the web's path is passed as the last argument
            // to the five-parameter overload.
            var serverUrl = DMFUtilities.ServerUtils.IsLite(parentWeb.FullPathString);
            return GetWebChildrenFiltered(parentWeb, filter, urlfilter, contentClassFilters, serverUrl);
        }
        #endregion
    }
}
