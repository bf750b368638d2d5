/*
 * Searches SharePoint for sites, webs and document libraries to fill a site tree, and returns them
 * as SiteSearchResult lists with favourites flagged. AdvancedSearchSiteTree sends the caller's
 * query text through client-side search, then applies the server's URL and library exclusions.
 * SearchSiteTree and SearchSiteTreePaged build a title query through client-side search for lite
 * servers; for other servers they call a service wrapper and parse the XML it returns. Each entry
 * point loads the flattened favourites once, before it queries. It then converts every row through
 * CreateSiteResult and compares it against that list to set IsFavourite.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Xml.Linq;
using DMFUtilities;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs;
using RallaVik.SharePoint.WebServices.Core;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Search.Query;

namespace RallaVik.DMF.LocalService.Service
{
    public partial class LocalDMFService : ILocalDMFService, ILocalDMFServiceNoCallBack, IRegistryServices, IRegistryServicesNoCallBack
    {
        /// <summary>
        /// Search using Sharepoint Search.
        /// </summary>
        public List<SiteSearchResult> AdvancedSearchSiteTree(string webUrl, string querytext, int startrow, out int totalrows)
        {
            var siteSearchResults = new List<SiteSearchResult>();
            // Loaded once, before the query, so every row is compared against the same flat list.
            // The list is empty when the feature is disabled or when loading fails.
            var existingRootFavourites = LoadExistingRootFavourites();

            var server = ServiceUtils.GetServerFromUrl(webUrl);
            // An unknown server ends the search early with an empty list and zero rows. The server
            // entry is needed below for the exclusion lists and the private-groups flag.
            if (server == null)
            {
                Trace.WriteWarning($"Cannot find server for WebUrl:{webUrl}");
                totalrows = 0;
                return new List<SiteSearchResult>();
            }

            using (miveRenClientContext clientContext = new miveRenClientContext(webUrl, false))
            {
                // StartRow is a zero-based offset and RowLimit caps each page at 100 rows, so page
                // n starts at row 100*n. TrimDuplicates is false so near-identical rows are kept,
                // and query rules are off so promoted results cannot change the list.
                var kq = new KeywordQuery(clientContext)
                {
                    QueryText = querytext,
                    SelectProperties = { "Title", "Path", "SiteName", "ContentClass", "ContentType", "ContentTypeId", "WebTemplate" },
                    StartRow = startrow,
                    RowLimit = 100,
                    TrimDuplicates = false,
                    EnableStemming = true,
                    EnableQueryRules = false
                };

                // QueryPropertyValueTypeIndex 1 marks the value as a string, matching StrVal;
                // index 3, used below, marks a Boolean.
                kq.Properties.SetQueryPropertyValue("clienttype", new QueryPropertyValue { StrVal = "AllResultsQuery", QueryPropertyValueTypeIndex = 1 });

                // Dynamic groups are requested only for Microsoft 365 servers whose entry enables
                // private groups; on-premises queries never send the property.
                if (ServiceUtils.Is365Server(webUrl))
                {
                    //Check if private groups are supported.
                    //https://docs.microsoft.com/en-us/previous-versions/office/developer/sharepoint-2013/hh750592(v=office.15)?redirectedfrom=MSDN#bk_EnableDynamicGroups

                    if (server.EnablePrivateGroups)
                    {
                        var val = new QueryPropertyValue() { BoolVal = true, QueryPropertyValueTypeIndex = 3 };
                        kq.Properties.SetQueryPropertyValue("EnableDynamicGroups", val);
                    }
                }

                // SearchExecutor.ExecuteQuery only queues the request, and the client context's
                // ExecuteQuery sends it. results.Value cannot be read before that second call.
                var results = new SearchExecutor(clientContext).ExecuteQuery(kq);
                clientContext.ExecuteQuery();
                // Total rows come from the first result table, which holds the relevant results,
                // so paging counts ignore any other tables.
                totalrows = results.Value[0].TotalRows;

                var urlsExcludedFromTree = new List<string>();
                var librariesExcludedFromTree = new List<string>();

                // Both settings are ';'-separated strings. A null setting leaves its list empty,
                // and "A;B" gives the two entries "A" and "B".
                if (server.UrlsToExcludeFromSearchSiteTree != null)
                {
                    urlsExcludedFromTree = server.UrlsToExcludeFromSearchSiteTree.Split(new char[] { ';' }).ToList();
                }

                if (server.LibrariesToIgnore != null)
                {
                    librariesExcludedFromTree = server.LibrariesToIgnore.Split(new char[] { ';' }).ToList();
                }

                foreach (var item in results.Value[0].ResultRows)
                {
                    // A '#' that arrives double-encoded as %2523 is reduced to %23 before the
                    // decode. The stray second ';' is an empty statement.
                    var url = DMFUtilities.UrlUtility.Decode(item["Path"].ToString().Replace("%2523", "%23")); ;
                    // Path, ContentClass and Title are read without null checks, unlike
                    // ContentTypeId and WebTemplate.
                    var contentClass = item["ContentClass"].ToString();
                    var title = item["Title"].ToString();
                    var contentTypeId = string.Empty;
                    if (item["ContentTypeId"] != null) contentTypeId = item["ContentTypeId"].ToString();

                    var webTemplate = string.Empty;
                    // TryGetValue is used because a row may not contain WebTemplate at all, and a
                    // present but null value is also turned into an empty string.
                    if (item.TryGetValue("WebTemplate", out var result)) webTemplate = result != null ? result.ToString() : string.Empty;

                    // The index is taken from an upper-cased copy so "/Forms" is found in any
                    // casing, but the substring is cut from the original URL. For example,
                    // ".../Shared Documents/Forms/AllItems.aspx" gives ".../Shared Documents".
                    var formsIndex = url.ToUpperInvariant().LastIndexOf("/FORMS", StringComparison.InvariantCulture);
                    var folderurl = formsIndex != -1 ? url.Substring(0, formsIndex) : url;
                    var res = CreateSiteResult(url, folderurl, contentClass, title, webTemplate, "", contentTypeId);

                    // A null result from CreateSiteResult is dropped without a favourite check.
                    if (res != null)
                    {
                        // An exclusion entry matches when the result URL ends with it. An entry
                        // longer than the URL never matches, and an empty entry (for example
                        // from a trailing ';') is ignored.
                        var urlsExcludedFromTreeResults = urlsExcludedFromTree.Where(s => s.Length > 0 && res.URL.EndsWith(s, StringComparison.Ordinal));
                        // Library exclusion is an exact, case-sensitive match on the result title,
                        // while URL exclusion is a suffix match on the result URL.
                        if (!librariesExcludedFromTree.Contains(res.Title) && !urlsExcludedFromTreeResults.Any())
                        {
                            // With views shown, every row is added. Otherwise a row is added only
                            // while no earlier result has a URL equal to this row's library
                            // folder, which collapses several views of one library.
                            if (DMFRegistryInterface.GetShowViewsInSearchSiteTree() || (!DMFRegistryInterface.GetShowViewsInSearchSiteTree() && (siteSearchResults.Count(r => r.URL == folderurl) == 0)))
                            {
                                siteSearchResults.Add(res);
                            }

                        }

                        // The favourite check uses the folder URL and also runs for excluded rows,
                        // whose result objects are then discarded.
                        AssignExistingFavoritesToSearchResults(existingRootFavourites, folderurl, res);
                    }
                }
            }

            return siteSearchResults;
        }

        /// <summary>
        /// Basic search using Search REST API.
        /// </summary>
        /// <param name="serverUrl">webURL (Lite Servers) or serverURL (on-prem) or oAuthURL (365).</param>
        public List<SiteSearchResult> SearchSiteTree(string serverUrl, string querytext, bool includedoclibs)
        {
            var siteSearchResults = new List<SiteSearchResult>();
            var existingRootFavourites = LoadExistingRootFavourites();

            // Lite servers are searched directly through client-side search; every other server
            // goes through the service wrapper. ServerCollection.Current is indexed by the same
            // URL the caller passed.
            if (ServerCollection.Current[serverUrl].IsLiteServer)
            {
                using (miveRenClientContext clientContext = new miveRenClientContext(serverUrl, false))
                {
                    var kq = new KeywordQuery(clientContext);

                    // The title field is Title on Microsoft 365 or when no custom managed property
                    // is set; otherwise the custom property is used and also selected. With
                    // property P, query "fin*" and no libraries, the text becomes
                    // "(contentclass:STS_Site OR contentclass:STS_Web) AND (P:fin*)". querytext is
                    // inserted as is, so any KQL operators in it take effect.
                    if (ServiceUtils.Is365Server(serverUrl) || String.IsNullOrEmpty(DMFSettings.Current.CustomTitleManagedProperty.Value))
                    {
                        if (includedoclibs)
                        {
                            kq.QueryText = $"(contentclass:STS_Site OR contentclass:STS_Web OR contentclass:STS_List_DocumentLibrary) AND (Title:{querytext})";
                        }
                        else
                        {
                            kq.QueryText = $"(contentclass:STS_Site OR contentclass:STS_Web) AND (Title:{querytext})";
                        }
                    }
                    else
                    {
                        if (includedoclibs)
                        {
                            kq.QueryText = $"(contentclass:STS_Site OR contentclass:STS_Web OR contentclass:STS_List_DocumentLibrary) AND ({DMFSettings.Current.CustomTitleManagedProperty.Value}:{querytext})";
                        }
                        else
                        {
                            kq.QueryText = $"(contentclass:STS_Site OR contentclass:STS_Web) AND ({DMFSettings.Current.CustomTitleManagedProperty.Value}:{querytext})";
                        }

                        kq.SelectProperties.Add(DMFSettings.Current.CustomTitleManagedProperty.Value);
                    }

                    kq.SelectProperties.Add("Title");
                    kq.SelectProperties.Add("Path");
                    kq.SelectProperties.Add("SiteName");
                    kq.SelectProperties.Add("ContentClass");
                    kq.SelectProperties.Add("ContentType");
                    kq.SelectProperties.Add("ContentTypeId");
                    kq.SelectProperties.Add("WebTemplate");

                    // Query rules are off and clienttype is a string value, as in the advanced
                    // search. No StartRow or RowLimit is set, so only the service's default first
                    // page is returned.
                    kq.EnableQueryRules = false;
                    kq.Properties.SetQueryPropertyValue("clienttype", new QueryPropertyValue { StrVal = "AllResultsQuery", QueryPropertyValueTypeIndex = 1 });

                    var results = new SearchExecutor(clientContext).ExecuteQuery(kq);
                    // This call sends the queued search; the results are read only after it.
                    clientContext.ExecuteQuery();

                    ProcessSearchSiteTreeResultsForLiteServer(results, existingRootFavourites, siteSearchResults);
                }
            }
            else
            {
                // includedoclibs is passed by ref, so the registry call can change it before it is
                // sent to the service.
                DMFRegistryInterface.SetTreeSearchDocLibCheck(ref includedoclibs);

                XDocument dataResults;

                var dmfSvcWrapper = new DMFServiceWrapper(serverUrl, ServiceUtils.GetServerFromUrl(serverUrl));

                try
                {
                    // The views setting chooses between the plain query and the unique-libraries
                    // query. includedoclibs is sent as "True" or "False" by bool.ToString.
                    if (DMFRegistryInterface.GetShowViewsInSearchSiteTree())
                    {
                        dataResults = XDocument.Parse(dmfSvcWrapper.SiteTreeQuery(serverUrl, querytext, includedoclibs.ToString()).OuterXml);
                    }
                    else
                    {
                        dataResults = XDocument.Parse(dmfSvcWrapper.SiteTreeQueryWithUniqueLibs(serverUrl, querytext, includedoclibs.ToString()).OuterXml);
                    }
                }
                catch (NullReferenceException e)
                {
                    // A NullReferenceException while querying or parsing returns null rather than
                    // an empty list, so callers must handle both. Other exception types propagate.
                    Trace.WriteError($"Search result data is null. For Lite Servers, search operation is not yet implemented.{Environment.NewLine}{e.Message}");
                    return null;
                }

                try
                {
                    if (dataResults != null)
                    {
                        // Every SearchData element at any depth is one result row.
                        IEnumerable<XElement> searchResults = from p in dataResults.Descendants("SearchData") select p;

                        ProcessSearchSiteTreeResults(searchResults, existingRootFavourites, siteSearchResults);
                    }
                }
                catch (NullReferenceException e)
                {
                    // Only a NullReferenceException while processing is turned into a null return;
                    // per-row failures are caught inside ProcessSearchSiteTreeResults.
                    Trace.WriteError($"Search site tree failed. {e.Message}");
                    return null;
                }
            }

            return siteSearchResults;
        }

        /// <summary>
        /// Basic search using Search REST API.
        /// </summary>
        /// <param name="serverUrl">webURL (Lite Servers) or serverURL (on-prem) or oAuthURL (365).</param>
        public List<SiteSearchResult> SearchSiteTreePaged(string serverUrl, string querytext, bool includedoclibs, int startrow, out int totalrows)
        {
            var siteSearchResults = new List<SiteSearchResult>();
            var existingRootFavourites = LoadExistingRootFavourites();

            // Assigned first so the early null returns and a failed service call still report zero
            // rows.
            totalrows = 0;

            if (ServerCollection.Current[serverUrl].IsLiteServer)
            {
                using (miveRenClientContext clientContext = new miveRenClientContext(serverUrl, false))
                {
                    var kq = new KeywordQuery(clientContext);

                    // The query text is built the same way as in SearchSiteTree, so changes to one
                    // should be mirrored in the other.
                    if (ServiceUtils.Is365Server(serverUrl) || String.IsNullOrEmpty(DMFSettings.Current.CustomTitleManagedProperty.Value))
                    {
                        if (includedoclibs)
                        {
                            kq.QueryText = $"(contentclass:STS_Site OR contentclass:STS_Web OR contentclass:STS_List_DocumentLibrary) AND (Title:{querytext})";
                        }
                        else
                        {
                            kq.QueryText = $"(contentclass:STS_Site OR contentclass:STS_Web) AND (Title:{querytext})";
                        }
                    }
                    else
                    {
                        if (includedoclibs)
                        {
                            kq.QueryText = $"(contentclass:STS_Site OR contentclass:STS_Web OR contentclass:STS_List_DocumentLibrary) AND ({DMFSettings.Current.CustomTitleManagedProperty.Value}:{querytext})";
                        }
                        else
                        {
                            kq.QueryText = $"(contentclass:STS_Site OR contentclass:STS_Web) AND ({DMFSettings.Current.CustomTitleManagedProperty.Value}:{querytext})";
                        }

                        kq.SelectProperties.Add(DMFSettings.Current.CustomTitleManagedProperty.Value);
                    }

                    kq.SelectProperties.Add("Title");
                    kq.SelectProperties.Add("Path");
                    kq.SelectProperties.Add("SiteName");
                    kq.SelectProperties.Add("ContentClass");
                    kq.SelectProperties.Add("ContentType");
                    kq.SelectProperties.Add("ContentTypeId");
                    kq.SelectProperties.Add("WebTemplate");

                    // StartRow is the zero-based offset of the page; the page size is left at the
                    // service default.
                    kq.StartRow = startrow;
                    kq.EnableQueryRules = false;
                    kq.Properties.SetQueryPropertyValue("clienttype", new QueryPropertyValue { StrVal = "AllResultsQuery", QueryPropertyValueTypeIndex = 1 });

                    var results = new SearchExecutor(clientContext).ExecuteQuery(kq);
                    clientContext.ExecuteQuery();

                    // The total is read after the context executes, from the first result table.
                    totalrows = results.Value[0].TotalRows;

                    ProcessSearchSiteTreeResultsForLiteServer(results, existingRootFavourites, siteSearchResults);
                }
            }
            else
            {
                // As in SearchSiteTree, the registry call may overwrite includedoclibs before it
                // is sent.
                DMFRegistryInterface.SetTreeSearchDocLibCheck(ref includedoclibs);

                XDocument dataResults;

                var dmfSvcWrapper = new DMFServiceWrapper(serverUrl, ServiceUtils.GetServerFromUrl(serverUrl));

                try
                {
                    if (DMFRegistryInterface.GetShowViewsInSearchSiteTree())
                    {
                        // The paged service calls take the same arguments as the unpaged ones,
                        // plus startrow.
                        dataResults = XDocument.Parse(dmfSvcWrapper.SiteTreeQueryPaged(serverUrl, querytext, includedoclibs.ToString(), startrow).OuterXml);
                    }
                    else
                    {
                        dataResults = XDocument.Parse(dmfSvcWrapper.SiteTreeQueryWithUniqueLibsPaged(serverUrl, querytext, includedoclibs.ToString(), startrow).OuterXml);
                    }
                }
                catch (NullReferenceException e)
                {
                    Trace.WriteError($"Search result data is null.  For Lite Servers, search operation is not yet implemented.{Environment.NewLine}{e.Message}");
                    return null;
                }

                try
                {
                    if (dataResults != null)
                    {
                        IEnumerable<XElement> searchResults = from p in dataResults.Descendants("SearchData") select p;
                        // The total comes from the "totalrows" attribute of the root NewDataSet
                        // element. If the element or attribute is missing, the
                        // NullReferenceException is caught below and the method returns null; a
                        // non-numeric value throws a FormatException that is not caught here.
                        totalrows = int.Parse(dataResults.Element("NewDataSet").Attributes("totalrows").FirstOrDefault().Value);

                        ProcessSearchSiteTreeResults(searchResults, existingRootFavourites, siteSearchResults);
                    }
                }
                catch (NullReferenceException e)
                {
                    Trace.WriteError($"Search site tree failed. {e.Message}");
                    return null;
                }
            }

            return siteSearchResults;
        }

        /// <summary>
        /// Returns the leaf favourites found under the first child of the favourites root,
        /// flattened. The list is empty when the setting disables favourites, when there are no
        /// children, or on any exception, which is logged as a warning.
        /// </summary>
        private List<TreeItemVM> LoadExistingRootFavourites()
        {
            var existingRootFavourites = new List<TreeItemVM>();

            if (!DMFSettings.Current.DisableAddFavoritesInSearchSiteTree.Value)
            {
                try
                {
                    var rootFavouritesVM = GetFavorites(false);

                    if (rootFavouritesVM?.Children != null && rootFavouritesVM.Children.Count > 0)
                    {
                        // Only Children[0] is walked; any later root children are not searched.
                        existingRootFavourites = GetExistingFavourites(rootFavouritesVM.Children[0]);
                    }
                }
                catch (Exception e)
                {
                    existingRootFavourites = new List<TreeItemVM>();
                    Trace.WriteWarning($"Search results will not be identified as favourites - {e}");
                }
            }

            return existingRootFavourites;
        }

        /// <summary>
        /// Sets IsFavourite to true when a favourite's Path equals url after trimming '/' from both
        /// ends and URL-decoding each, ignoring case. For example, "/sites/a/Shared%20Documents/"
        /// matches "sites/a/shared documents". With no match the flag is left as CreateSiteResult
        /// set it; with an empty list it is set to false.
        /// </summary>
        private static void AssignExistingFavoritesToSearchResults(List<TreeItemVM> existingRootFavourites, string url, SiteSearchResult res)
        {
            if (existingRootFavourites.Any())
            {
                try
                {
                    // Favourites with a blank Path are skipped so they cannot match an empty url.
                    if (existingRootFavourites
                        .Where(p => !string.IsNullOrWhiteSpace(p.Path) && string.Equals(HttpUtility.UrlDecode(p.Path.Trim('/')), HttpUtility.UrlDecode(url.Trim('/')), StringComparison.InvariantCultureIgnoreCase))
                        .FirstOrDefault() is TreeItemVM favItem)
                    {
                        res.IsFavourite = true;
                    }
                }
                catch (Exception e)
                {
                    // A failed comparison is logged as an error and the result is marked as not a
                    // favourite, so one bad entry does not stop the search.
                    res.IsFavourite = false;
                    Trace.WriteError($"Exception occurred while trying to assign existing favorites to search results: {e}");
                }
            }
            else
            {
                res.IsFavourite = false;
            }
        }

        /// <summary>
        /// Walks the tree depth-first. Groups are descended into but not added themselves, so the
        /// list holds only leaves, in tree order.
        /// </summary>
        private List<TreeItemVM> GetExistingFavourites(TreeItemVM parentVM)
        {
            var favouritesList = new List<TreeItemVM>();

            foreach (var child in parentVM.Children)
            {
                if (child is FavouriteGroupVM childGroupVM)
                {
                    favouritesList.AddRange(GetExistingFavourites(childGroupVM));
                }
                else
                {
                    favouritesList.Add(child);
                }
            }

            return favouritesList;
        }

        /// <summary>
        /// Element names are matched in exactly two casings, such as "TITLE" or "Title" but not
        /// "title". A row missing its content class, title, URL or path makes First() throw; the
        /// row is then logged and skipped while the others continue.
        /// </summary>
        private void ProcessSearchSiteTreeResults(IEnumerable<XElement> searchResults, List<TreeItemVM> existingRootFavourites, List<SiteSearchResult> siteSearchResults)
        {
            foreach (var item in searchResults)
            {
                try
                {
                    var contentClass = from p in item.Descendants() where p.Name == "CONTENTCLASS" || p.Name == "contentclass" select p;
                    var title = from p in item.Descendants() where p.Name == "TITLE" || p.Name == "Title" select p;
                    var url = from p in item.Descendants() where p.Name == "URL" || p.Name == "Url" select p;
                    var path = from p in item.Descendants() where p.Name == "PATH" || p.Name == "Path" select p;
                    // The content type id is read from the CONTENTTYPE element; if it is absent
                    // the value stays empty.
                    var contentTypeId = from p in item.Descendants() where p.Name == "CONTENTTYPE" || p.Name == "contenttype" select p;
                    var webTemplate = from p in item.Descendants() where p.Name == "WEBTEMPLATE" || p.Name == "WebTemplate" select p;

                    var contentTypeIdValue = string.Empty;
                    if (contentTypeId.FirstOrDefault() != null) contentTypeIdValue = contentTypeId.FirstOrDefault().Value;

                    // webTemplate is null when the element is absent, because of the
                    // null-conditional operator. Here path and url are separate fields of the XML
                    // row rather than derived from each other.
                    SiteSearchResult res = CreateSiteResult(path.First().Value, url.First().Value, contentClass.First().Value, title.First().Value, webTemplate.FirstOrDefault()?.Value, contentTypeIdValue, string.Empty);

                    // The favourite check here uses the row's URL element rather than its path.
                    AssignExistingFavoritesToSearchResults(existingRootFavourites, url.First().Value, res);

                    siteSearchResults.Add(res);
                }
                catch (Exception e)
                {
                    Trace.WriteWarning($"Search result {item} could not be displayed in search site tree: {e}");
                }
            }
        }

        /// <summary>
        /// Converts lite-server rows the same way as the advanced search, but without path
        /// decoding, exclusion lists or view collapsing. There is no try/catch, so a failing row
        /// ends the whole search.
        /// </summary>
        private void ProcessSearchSiteTreeResultsForLiteServer(ClientResult<ResultTableCollection> results, List<TreeItemVM> existingRootFavourites, List<SiteSearchResult> siteSearchResults)
        {
            foreach (var item in results.Value[0].ResultRows)
            {
                var path = item["Path"].ToString();
                var contentClass = item["ContentClass"].ToString();
                var title = item["Title"].ToString();
                // A null ContentTypeId stays null here, whereas the advanced search turns it into
                // an empty string.
                var contentTypeId = item["ContentTypeId"]?.ToString();

                var webTemplate = string.Empty;
                if (item.TryGetValue("WebTemplate", out var result)) webTemplate = result != null ? result.ToString() : string.Empty;

                //NOTE: Results for document library items have SourceUrl ending with forms/[relativepath], so remove it
                var formsIndex = path.ToUpperInvariant().LastIndexOf("/FORMS", StringComparison.InvariantCulture);
                // A path without "/Forms" is used unchanged as the URL; otherwise the library root
                // is kept as the URL and the full path is still passed first.
                var url = formsIndex != -1 ? path.Substring(0, formsIndex) : path;

                var res = CreateSiteResult(path, url, contentClass, title, webTemplate, "", contentTypeId);

                if (res != null)
                {
                    // Favourites are matched against the library root URL, so a favourite library
                    // is also found through its form pages.
                    AssignExistingFavoritesToSearchResults(existingRootFavourites, url, res);

                    siteSearchResults.Add(res);
                }
            }
        }
    }
}
