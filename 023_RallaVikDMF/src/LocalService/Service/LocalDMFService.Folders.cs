/*
 * Reads folder, list view, navigation term and site data from SharePoint servers for the local
 * service. Each method takes one of two routes: a "lite" route through LiteServerUtils, or a route
 * through DMFServiceWrapper web service calls that return XML. On the web service route,
 * ProcessFolders turns the folder XML into miveRenFolder objects for both folder-listing entry
 * points. LocalServiceCache holds URL-keyed entries: folder details and filing permission flags
 * are read from it, and cached content types are evicted from it. Most failures are logged through
 * Trace and return empty lists, null or zero, while FaultException is rethrown to the caller.
 */
using System;
using TaxonomyTerm = RallaVik.DMF.SharePointArtifacts.TaxonomyTerm;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.ServiceModel;
using System.Threading.Tasks;
using System.Web;
using System.Xml;
using System.Xml.Linq;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.DataContracts;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.ServiceTypes.Rest.Search;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.SharePointArtifacts;
using DMFUtilities;
using RallaVik.SharePoint.WebServices.DMF;
using RallaVik.SharePoint.WebServices.DMF.DMF;

namespace RallaVik.DMF.LocalService.Service
{
    public partial class LocalDMFService : ILocalDMFService, ILocalDMFServiceNoCallBack, IRegistryServices, IRegistryServicesNoCallBack
    {
        /// <summary>
        /// Reads the list's non-hidden views over REST and maps each one to a ViewInfo, parsing its
        /// sort field and direction from the view's CAML query. Nothing here is cached, and any
        /// failure gives an empty list.
        /// </summary>
        private IList<ViewInfo> GetListViewsWithoutCache(string webUrl, string listUrl)
        {
            // requestId ties the REST request to the error entry logged if the call fails.
            var requestId = Guid.NewGuid();
            try
            {
                // Trimmed so the endpoint built from webUrl does not carry a trailing slash.
                webUrl = webUrl.TrimEnd('/');
                var listUrlPath = UrlUtility.GetServerRelativeUrlFromUrl(listUrl);
                // Sorting PersonalView ascending puts shared views (false) before personal ones,
                // with each group ordered by title.
                var queryParms = "$select=BaseViewId,Id,DefaultView,PersonalView,Scope,TabularView,Title,ViewQuery&$filter=Hidden eq false&$orderBy=PersonalView asc,Title asc";
                var views = RequestHelper.GetJsonRequestData<ServiceTypes.Rest.Views>(SharePointRESTData.GetListPropertyByServerRelativeUrlEndpoint(webUrl, listUrlPath, "Views", queryParms), webUrl, false, requestId);
                var viewInfoList = new List<ViewInfo>();
                // A null response, null results or zero views all give an empty list rather than
                // null.
                if (views?.results == null || !views.results.Any()) return viewInfoList;
                // Holds titles already added, so a duplicate title keeps only the first view in
                // server order. For example, a shared and a personal "All Documents" yield only
                // the shared one, because shared views sort first.
                var processed = new List<string>();
                foreach (var viewResult in views.results)
                {
                    // Per-view try, so a view whose query cannot be parsed is dropped with a
                    // warning while the rest are still returned.
                    try
                    {
                        // Views with a null or empty title are skipped.
                        if (string.IsNullOrEmpty(viewResult.Title) || processed.Contains(viewResult.Title)) continue;
                        var (orderBy, ascending) = ViewQueryHelper.GetOrderByDetails(viewResult.ViewQuery);
                        var viewInfo = new ViewInfo
                        {
                            BaseViewId = viewResult.BaseViewId,
                            Id = viewResult.Id,
                            OrderBy = orderBy,
                            Ascending = ascending,
                            Scope = viewResult.Scope,
                            TabularView = viewResult.TabularView,
                            Title = viewResult.Title,
                            DefaultView = viewResult.DefaultView,
                            PersonalView = viewResult.PersonalView
                        };
                        viewInfoList.Add(viewInfo);
                        processed.Add(viewInfo.Title);
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteWarning(ex.ToString());
                    }
                }
                return viewInfoList;
            }
            catch (Exception ex)
            {
                // Covers failures of the REST call itself; the method then returns an empty list.
                Trace.WriteError($"Exception attempting to get List Views RequestId:{requestId} Exception:{ex}");
            }
            return new List<ViewInfo>();
        }

        /// <summary>
        /// Lists the metadata navigation hierarchies configured on a list and loads the term set
        /// behind each hierarchy field. Returns null when the service returns no navigation nodes,
        /// but an empty list when nodes exist with no term sets.
        /// </summary>
        public List<miveRenTermSet> GetNavigationTermSets(ImvSPList list)
        {
            var url = UrlUtility.GetServerUrlFromUrl(list.FullPathString);
            var dmfServiceWrapper = new DMFServiceWrapper(url, ServiceUtils.GetServerFromUrl(url), 1);
            var mdNodes = dmfServiceWrapper.GetMetadataNavigationNodes(list.SiteID.ToString(),
                list.WebID.ToString(), list.ID.ToString());
            if (mdNodes == null) return null;
            var xDoc = XDocument.Parse(mdNodes.OuterXml);
            // Only MetadataField elements nested under NavigationHierarchies are considered.
            var metadataFields = xDoc.Descendants("NavigationHierarchies").Descendants("MetadataField").Select(p => p);
            var termSets = new List<miveRenTermSet>();
            foreach (XElement metadataField in metadataFields)
            {
                // First() throws when a MetadataField has no FieldID attribute. Nothing here
                // catches that, so it reaches the caller.
                var termSetXml = dmfServiceWrapper.GetTermSetForIDs(list.SiteID.ToString(), list.WebID.ToString(), list.ID.ToString(), metadataField.Attributes("FieldID").First().Value);
                // A field whose term set cannot be fetched is skipped, not failed.
                if (termSetXml == null) continue;
                var termSet = (TaxonomyTermSet)DMFUtilities.Serializer.DeSerializeObject(termSetXml, typeof(TaxonomyTermSet));
                // new Guid throws FormatException if FieldID is not a GUID; CachedDisplayName is
                // also required.
                var fieldId = new Guid(metadataField.Attributes("FieldID").First().Value);
                var fieldName = metadataField.Attributes("CachedDisplayName").First().Value;
                var miveRenTermSet = new miveRenTermSet(termSet, fieldId, fieldName, list);
                termSets.Add(miveRenTermSet);
            }

            return termSets;

        }

        /// <summary>
        /// Fetches the top-level terms of a navigation term set and wraps each in a miveRenTerm
        /// tied to that set. A null response gives an empty list.
        /// </summary>
        public List<miveRenTerm> GetNavigationTermsFromTS(miveRenTermSet parentTermSet)
        {
            // The list's DisplayText is what gets passed as the term store argument.
            var termStore = parentTermSet.List.DisplayText;
            var terms =
                LiteServerUtils.GetChildTermsFromLocation(parentTermSet.List.WebUrl, termStore, parentTermSet.FieldName, ""); //putting in blank terms reference the termset level so does not get the children of a specific term.
            if (terms == null) return new List<miveRenTerm>();
            var taxonomyTerms = (List<TaxonomyTerm>)DMFUtilities.Serializer.DeSerializeObject(terms, typeof(List<TaxonomyTerm>));
            // List.Sort uses the default comparer of TaxonomyTerm, so the order is whatever that
            // type's comparison defines.
            taxonomyTerms.Sort();
            var navTerms = new List<miveRenTerm>();
            foreach (var term in taxonomyTerms)
                navTerms.Add(new miveRenTerm(term, parentTermSet));
            return navTerms;
        }

        /// <summary>
        /// Same flow as GetNavigationTermsFromTS, but asks for the children of one term by passing
        /// that term's ID as the location.
        /// </summary>
        public List<miveRenTerm> GetNavigationTerms(miveRenTerm parentTerm, miveRenTermSet parentTermSet)
        {
            var termStore = parentTermSet.List.DisplayText;
            
            
            // The parent must actually be a TaxonomyTerm; the cast throws for any other miveRenTerm.
            var terms = LiteServerUtils.GetChildTermsFromLocation(parentTermSet.List.WebUrl, termStore, parentTermSet.FieldName, ((TaxonomyTerm)parentTerm).ID.ToString());
            if (terms == null) return new List<miveRenTerm>();
            var taxonomyTerms = (List<TaxonomyTerm>)DMFUtilities.Serializer.DeSerializeObject(terms, typeof(List<TaxonomyTerm>));
            // Ordered by TaxonomyTerm's default comparer, as for the term set level.
            taxonomyTerms.Sort();
            var navTerms = new List<miveRenTerm>();
            foreach (var term in taxonomyTerms)
                navTerms.Add(new miveRenTerm(term, parentTermSet));
            return navTerms;
        }

        /// <summary>
        /// Converts the folder URL to a server-relative path and delegates to LiteServerUtils.
        /// Service faults are logged and rethrown so the caller receives them, while any other
        /// error is logged and gives an empty list.
        /// </summary>
        public List<miveRenFolder> GetSubFolders(string webUrl, Guid listId, string folderUrl, bool showAll)
        {
            try
            {
                var folderRelativeUrl = UrlUtility.GetServerRelativeUrlFromUrl(folderUrl);
                // showAll is passed straight through to LiteServerUtils.
                return LiteServerUtils.GetSubFolders(webUrl, listId, showAll, folderRelativeUrl);
            }
            catch (FaultException ex)
            {
                Trace.WriteWarning(ex.ToString());
                throw;
            }
            catch (Exception ex)
            {
                Trace.WriteWarning($"Failed to get sub folder of folder '{folderUrl}' {ex}");
                return new List<miveRenFolder>();
            }
        }

        /// <summary>
        /// Same as GetSubFolders, but with a filter and showAll fixed to false.
        /// </summary>
        public List<miveRenFolder> GetSubFoldersFiltered(string webUrl, Guid listId, string folderUrl, string filter)
        {
            try
            {
                var folderRelativeUrl = UrlUtility.GetServerRelativeUrlFromUrl(folderUrl);
                return LiteServerUtils.GetSubFolders(webUrl, listId, false, folderRelativeUrl, filter);
            }
            catch (FaultException ex)
            {
                Trace.WriteWarning(ex.ToString());
                throw;
            }
            catch (Exception ex)
            {
                Trace.WriteWarning($"Failed to get sub folder of folder '{folderUrl}' {ex}");
                return new List<miveRenFolder>();
            }
        }

        /// <summary>
        /// Answers whether the current user may add items at a list or folder URL. The answer comes
        /// from the cache, or from LiteServerUtils on lite or newer servers, or from the folder's
        /// Add flag. Returns null when the lookup fails.
        /// </summary>
        public bool? HasFilingPermissions(string listOrFolderUrl, string listId, string itemId, bool isFolder)
        {
            //folder can be list or folder url
            bool? hasPermissions = null;
            var controllerName = "HasFilingPermissions";
            // The key is built from the URL alone, so listId, itemId and isFolder do not change
            // which cached answer is returned.
            var hasFilingPermissionsCacheKey = LocalServiceCache.BuildCacheKey("ListOrFolderPermissions", listOrFolderUrl);
            // The cached bool is the Add flag stored further down, returned as-is.
            if (LocalServiceCache.Default.TryGetValue(hasFilingPermissionsCacheKey, out bool isReadOnly))
                return isReadOnly;
            var webUrl = GetWebUrlFromUrl(listOrFolderUrl);
            // Major version 15 or higher goes to LiteServerUtils, e.g. 15 takes this branch and 14
            // falls through to the web service. The result of this branch is not cached here.
            if (ServiceUtils.IsLiteServer(webUrl) || LiteServerUtils.GetServerMajorVersion(webUrl) > 14)
                return LiteServerUtils.HasFilingPermissions(webUrl, listOrFolderUrl, listId, itemId, isFolder);
            try
            {
                FolderMetadataInfo filingLocationDetails = null;
                var folderCacheKey = LocalServiceCache.BuildCacheKey("Folder", listOrFolderUrl);
                // Reads folder details cached under the "Folder" key when present; this method
                // never stores into that key.
                if (LocalServiceCache.Default.TryGetValue(folderCacheKey, out FolderMetadataInfo cachedFolderDetails))
                    filingLocationDetails = cachedFolderDetails;
                else
                    filingLocationDetails = new DMFServiceWrapper(webUrl, ServiceUtils.GetServerFromUrl(webUrl), 1).GetFolderDetails(listOrFolderUrl);
                // The Add flag is cached for 120 seconds. If the details came back null, reading
                // Add throws and the catch below returns null.
                LocalServiceCache.Default.Set(hasFilingPermissionsCacheKey, filingLocationDetails.Add, DateTimeOffset.UtcNow.AddSeconds(120));
                hasPermissions = filingLocationDetails.Add;
            }
            catch (Exception ex)
            {
                Trace.WriteError($"{controllerName}: listOrFolderUrl: '{listOrFolderUrl}', Exception: {ex}");
                hasPermissions = null;
            }
            return hasPermissions;
        }

        /// <summary>
        /// Turns every folder element in the service XML into a miveRenFolder, filling fields from
        /// attributes and the IDs from the owning list.
        /// </summary>
        private List<miveRenFolder> ProcessFolders(ImvSPList list, XmlNode data)
        {
            //SP2010 attribute name is List, SP2013 onwards uses Name. So use URL.
            var miveRenFolders = new List<miveRenFolder>();
            // "//folder" matches at any depth, so nested folders come back as one flat list in
            // document order.
            foreach (XmlNode node in data.SelectNodes("//folder"))
            {
                var folder = new miveRenFolder();
                // The title and guid attributes are required; a missing one throws and aborts the
                // whole call.
                folder.DisplayText = node.Attributes["title"].Value;
                if (node.Attributes["isDocSet"] != null)
                {
                    // documentsetdescription is read only when isDocSet parses as a boolean;
                    // otherwise ISDocSet keeps its default.
                    if (bool.TryParse(node.Attributes["isDocSet"].Value, out var isDocSet))
                    {
                        folder.ISDocSet = isDocSet;
                        folder.Description = node.Attributes["documentsetdescription"] != null ? node.Attributes["documentsetdescription"].Value : string.Empty;
                    }
                }
                // Description fallbacks run in order: document set description, then
                // folderdescription, then description1. The first non-empty value wins.
                folder.Description = string.IsNullOrEmpty(folder.Description) && node.Attributes.GetNamedItem("folderdescription") != null ? node.Attributes.GetNamedItem("folderdescription").Value : folder.Description;
                folder.Description = string.IsNullOrEmpty(folder.Description) && node.Attributes.GetNamedItem("description1") != null ? node.Attributes.GetNamedItem("description1").Value : folder.Description;
                // Strips a leading "string;#" type prefix, e.g. "string;#Quarterly" becomes
                // "Quarterly". The bare prefix alone, with length 8, is kept unchanged.
                folder.Description = !string.IsNullOrEmpty(folder.Description) && folder.Description.StartsWith("string;#") && folder.Description.Length > 8 ? folder.Description.Substring(folder.Description.IndexOf("string;#") + 8) : folder.Description;
                folder.ContentTypeName = node.Attributes["contenttype"] != null ? node.Attributes["contenttype"].Value : string.Empty;
                //weird behavious where it maps guid as the childitem id
                folder.ID = new Guid(node.Attributes["guid"].Value);
                // ItemId is set only when the id attribute exists.
                if (node.Attributes["id"] != null) folder.ItemId = node.Attributes["id"].Value;
                if (node.Attributes["hasdocumentsetcontenttype"] != null)
                    if (bool.TryParse(node.Attributes["hasdocumentsetcontenttype"].Value, out var hasContentType))
                        folder.HasDocumentSetContentType = hasContentType;
                if (node.Attributes["absurl"] != null)
                {
                    var absUrl = new Uri(node.Attributes["absurl"].Value);
                    folder.FullPathString = absUrl.GetLeftPart(UriPartial.Authority).TrimEnd('/') + absUrl.LocalPath;
                }
                else
                    folder.FullPathString = list.ServerPathUriString.TrimEnd('/') + "/" + node.Attributes["URL"].Value.TrimStart('/');
                folder.ListID = list.ID;
                folder.SiteID = list.SiteID;
                folder.WebID = list.WebID;
                if (node.Attributes["defaultview"] != null)
                    folder.DefaultView = node.Attributes["defaultview"].Value;
                // Permission flags are read only when effectivepermissions is present, and its own
                // value is not inspected. Convert.ToBoolean accepts "True" or "false" and throws
                // FormatException on anything else.
                if (node.Attributes["effectivepermissions"] != null)
                {
                    SPBasePermissions basePermissions = 0;
                    if (node.Attributes["add"] != null && Convert.ToBoolean(node.Attributes["add"].Value))
                    {
                        basePermissions |= SPBasePermissions.AddListItems;
                    }
                    if (node.Attributes["edit"] != null && Convert.ToBoolean(node.Attributes["edit"].Value))
                    {
                        basePermissions |= SPBasePermissions.EditListItems;
                    }
                    if (node.Attributes["delete"] != null && Convert.ToBoolean(node.Attributes["delete"].Value))
                    {
                        basePermissions |= SPBasePermissions.DeleteListItems;
                    }
                    if (node.Attributes["view"] != null && Convert.ToBoolean(node.Attributes["view"].Value))
                    {
                        basePermissions |= SPBasePermissions.ViewListItems;
                    }
                    if (node.Attributes["open"] != null && Convert.ToBoolean(node.Attributes["open"].Value))
                    {
                        basePermissions |= SPBasePermissions.Open;
                    }
                    if (node.Attributes["rename"] != null && Convert.ToBoolean(node.Attributes["rename"].Value))
                    {
                        // A rename right grants view, add, delete and open-item rights together.
                        basePermissions |= (SPBasePermissions.ViewListItems | SPBasePermissions.AddListItems | SPBasePermissions.DeleteListItems | SPBasePermissions.OpenItems);
                    }
                    folder.EffectiveBasePermissions = basePermissions;
                }
                else
                {
                    // Without effectivepermissions the folder gets no permissions at all.
                    folder.EffectiveBasePermissions = 0;
                }

                long children = 0;
                // Children is set only when subfolders parses as a long; otherwise it keeps its
                // default.
                if (node.Attributes.GetNamedItem("subfolders") != null && long.TryParse(node.Attributes["subfolders"].Value, out children))
                    folder.Children = children;
                // ChangeToken is assigned only for a non-empty chtoken.
                if (node.Attributes.GetNamedItem("chtoken") != null && !string.IsNullOrEmpty(node.Attributes.GetNamedItem("chtoken").Value))
                    folder.ChangeToken = node.Attributes.GetNamedItem("chtoken").Value;
                miveRenFolders.Add(folder);
            }

            return miveRenFolders;

        }


        /// <summary>
        /// Implementation of GetListFoldersFiltered in LocalService.
        /// </summary>
        /// <remarks>
        /// Temporary method added to address 88475: Untyped Async: Sidebar > DMF error retrieving folders when Heavily Loaded
        /// </remarks>
        public List<miveRenFolder> GetListFoldersFiltered(ImvSPList list, string filter, string urlfilter = "")
        {
            // Hack added to work around: 86062: 30 sec. Delay after save with LITE folder taxonomy properties
            var serverContentTypesCacheKey = LocalServiceCache.BuildCacheKey("ContentTypes", HttpUtility.UrlPathEncode(list.FullPathString));
            // Evicting this entry makes the next content type lookup for the list go back to the
            // server.
            LocalServiceCache.Default.Remove(serverContentTypesCacheKey);
            var url = UrlUtility.GetServerUrlFromUrl(list.FullPathString);
            // Lite servers use the root-folder route with the filter; urlfilter is only sent on
            // the web service route.
            if (DMFUtilities.ServerUtils.IsLite(url))
                return LiteServerUtils.GetRootFolderSubFolders(GetWebUrlFromUrl(list.FullPathString), list.ID, false, filter);
            // The web service returns folder XML that ProcessFolders converts.
            var data = new DMFServiceWrapper(url, ServiceUtils.GetServerFromUrl(url), 1).GetFoldersFiltered(list.SiteID.ToString(),
                list.WebID.ToString(), list.ID.ToString(), string.Empty, string.Empty, string.Empty, filter, urlfilter);
            return ProcessFolders(list, data);
        }

        /// <summary>
        /// Lists the folders of a list, first evicting the list's cached content types as the
        /// filtered variant does.
        /// </summary>
        public List<miveRenFolder> GetListFolders(ImvSPList list, bool showAll)
        {
            // Hack added to work around: 86062: 30 sec. Delay after save with LITE folder taxonomy properties
            var serverContentTypesCacheKey = LocalServiceCache.BuildCacheKey("ContentTypes", HttpUtility.UrlPathEncode(list.FullPathString));
            LocalServiceCache.Default.Remove(serverContentTypesCacheKey);
            if (ServiceUtils.IsLiteServer(list.FullPathString))
            {
                try
                {
                    // A non-blank WebUrl on the list is preferred; otherwise it is derived from
                    // the list's full path.
                    return LiteServerUtils.GetRootFolderSubFolders(string.IsNullOrWhiteSpace(list.WebUrl) ? GetWebUrlFromUrl(list.FullPathString) : list.WebUrl, list.ID, showAll);
                }
                catch (FaultException<WebTimeOutFault>)
                {
                    // The timeout fault is replaced by one whose reason names the threshold. For
                    // example, a NodestoTrigger of 1000 gives "More than 1000 folders at this
                    // location".
                    throw new FaultException<WebTimeOutFault>(new WebTimeOutFault("Too many folders", list.FullPathString),
                        new FaultReason("More than " + DMFSettings.Current.NodestoTrigger.Value + " folders at this location"));
                }
            }

            // On this route only a null or empty WebUrl triggers deriving it from the full path.
            var url = string.IsNullOrEmpty(list.WebUrl) ? GetWebUrlFromUrl(list.FullPathString) : list.WebUrl;
            var data = new DMFServiceWrapper(url, ServiceUtils.GetServerFromUrl(url), 1).GetFolders(list.SiteID.ToString(),
                list.WebID.ToString(), list.ID.ToString(), string.Empty, string.Empty, string.Empty);
            return ProcessFolders(list, data);
        }


        /// <summary>
        /// Returns the raw permission mask as a ulong, as LiteServerUtils produces it.
        /// </summary>
        public ulong GetSiteEffectiveBasePermissions(string siteUrl)
        {
            return LiteServerUtils.GetEffectiveBasePermissionsRaw(siteUrl);
        }

        /// <summary>
        /// Lists site collections from a search query, paging through results 500 rows at a time.
        /// totalsites always receives the reported total row count, or 0 when no results come back.
        /// </summary>
        internal static List<miveRenSite> GetSiteCollectionsUsingSearch(string serverUrl,
            string requestUrl, bool showall, bool countOnly, out int totalsites)
        {
            var webSites = new List<miveRenSite>();
            totalsites = 0;
            try
            {
                var data = RequestHelper.GetJsonRequestData<SearchResults>(requestUrl, serverUrl);
                if (data?.query?.PrimaryQueryResult?.RelevantResults == null)
                {
                    // No relevant results gives an empty list with totalsites left at 0.
                    Trace.WriteInformation("No RelevantResults found. ServerUrl:" + serverUrl + " RequestUrl:" + requestUrl);
                    return webSites;
                }

                totalsites = data.query.PrimaryQueryResult.RelevantResults.TotalRows;
                // countOnly returns right after totalsites is set, so no site objects are built.
                if (countOnly)
                    return new List<miveRenSite>();
                // Above the NodestoTrigger threshold without showall, a fault is thrown; the catch
                // below logs it and rethrows it.
                if (!showall && totalsites > DMFSettings.Current.NodestoTrigger.Value)
                    throw new FaultException<WebTimeOutFault>(new WebTimeOutFault("Too many sites", serverUrl, totalsites),
                        new FaultReason("More than " + DMFSettings.Current.NodestoTrigger.Value + " sites at this location"));
                ProcessSiteCollectionSearchData(data, webSites);
                const int rowLimit = 500;
                // The first page comes from requestUrl itself, so a total of 500 or fewer needs no
                // further requests.
                if (totalsites <= rowLimit)
                {
                    webSites.Sort();
                    return webSites;
                }

                // For 1234 rows, iterations is 3 and extra pages start at 500 and 1000, stopping
                // at 1500. For exactly 1000 rows, a page starting at 1000 is still requested.
                var iterations = (int)Math.Ceiling(totalsites / (double)rowLimit);
                var requests = new List<string>();
                for (var i = 1; i <= iterations; i++)
                {
                    var startRow = rowLimit * i;
                    if (startRow > totalsites) break;
                    requests.Add(requestUrl + "&startRow=" + startRow.ToString(CultureInfo.InvariantCulture));
                }
                var resultsBag = new ConcurrentBag<SearchResults>();
                // Pages are fetched concurrently into a ConcurrentBag, whose order is unspecified;
                // the sort afterwards gives a stable result. A failing page raises
                // AggregateException, which the general catch turns into an empty list.
                Parallel.ForEach(requests, req =>
                {
                    var results = RequestHelper.GetJsonRequestData<SearchResults>(req, serverUrl);
                    resultsBag.Add(results);
                });
                foreach (var r in resultsBag)
                    ProcessSiteCollectionSearchData(r, webSites);
                webSites.Sort();
                return webSites;
            }
            catch (FaultException ex)
            {
                Trace.WriteWarning("Too many Site Collections were returned using search method Message:\"" + ex.Message + "\"");
                throw;
            }
            catch (Exception ex)
            {
                // Any non-fault error yields an empty list. totalsites keeps whatever it was set
                // to before the failure.
                Trace.WriteError("Could not get Site Collections using search Message:\"" + ex.Message + "\"");
                return new List<miveRenSite>(0);
            }
        }

        /// <summary>
        /// Counts a web's child webs and lists, trying search first. When search reports 0 or
        /// fails, it falls back to REST counting, which also receives the escaped URL.
        /// </summary>
        public int GetWebChildCount(string webUrl)
        {
            // Encodes & and double quotes, which would otherwise break the URL and the quoted
            // search text.
            webUrl = webUrl.Replace("&", "%26").Replace("\"", "%22"); //amend  & to %26  " to %22
            int childCount = GetWebChildCountUsingSearch(webUrl);
            if (childCount > 0)
                return childCount;
            Trace.WriteWarning("Could not retrieve an accurate ChildCount for webUrl:" + webUrl + ". Attempting estimate count");
            return GetWebChildCountUsingRest(webUrl);
        }

        private static int GetWebChildCountUsingSearch(string webUrl)
        {
            try
            {
                // Matches webs and lists whose ParentLink is this web. Only the total row count is
                // used, so one row is enough.
                var searchRequestUrl =
                    new SearchRequestUrl(webUrl)
                    {
                        QueryText = "(ContentClass:\"STS_Web\" OR ContentClass:\"STS_List_*\") ParentLink:\"" + webUrl + "\"",
                        RowLimit = 1,
                        SelectProperties = "ContentClass",
                        TrimDuplicates = false,
                        IncludeTeamSites = true,
                        Path = webUrl
                    };
                var data = RequestHelper.GetJsonRequestData<SearchResults>(searchRequestUrl.ToString(), webUrl);
                // Missing parts of the response throw, and the catch turns that into 0.
                return data.query.PrimaryQueryResult.RelevantResults.TotalRows;
            }
            catch (Exception ex)
            {
                Trace.WriteError(ex);
                return 0;
            }
        }

        /// <summary>
        /// Counts visible document libraries (BaseType 1, BaseTemplate 101, at most 4999) plus
        /// subsites from WebInfos. For example, 3 libraries and 2 subsites give 5. Returns 0 on any
        /// failure.
        /// </summary>
        private int GetWebChildCountUsingRest(string webUrl)
        {
            var requestId = Guid.NewGuid();
            try
            {
                var listFilter = "BaseType eq 1 and BaseTemplate eq 101 and Hidden eq false";
                var listRequestUrl = webUrl + "/_api/web/Lists?$select=BaseType&$filter=" + listFilter + "&$top=4999";
                var data = RequestHelper.GetJsonRequestData<Results<List>>(listRequestUrl, webUrl, false, requestId);
                // A null response is treated as zero lists, so the subsite request still runs.
                var lists = data?.results ?? new List<List>();
                if (!lists.Any())
                    Trace.WriteInformation($"List count returned 0. WebUrl{webUrl} RequestId:{requestId}");
                var webRequestUrl = webUrl + "/_api/web/WebInfos?$select=WebTemplate";
                var subSitesData = RequestHelper.GetJsonRequestData<Results<Web>>(webRequestUrl, webUrl, false, requestId);
                var subSitesInfo = subSitesData?.results ?? new List<Web>();
                if (!subSitesInfo.Any())
                    Trace.WriteInformation($"SubSite count returned 0. WebUrl{webUrl} RequestId:{requestId}");
                // Total of both counts; each counted 0 has already been logged with the request
                // id.
                return lists.Count + subSitesInfo.Count;
            }
            catch (Exception ex)
            {
                Trace.WriteError($"WebUrl:{webUrl} RequestId:{requestId} Exception:{ex}");
                return 0;
            }
        }
    }
}
