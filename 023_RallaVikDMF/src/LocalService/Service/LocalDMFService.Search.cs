/*
 * Part of the local service that lists the child webs and lists of a SharePoint web, fetches
 * licences, probes a server's root site, updates items and reads content types, and runs searches.
 * Most methods branch on a "lite" flag. Lite servers go through LiteServerUtils, the SearchService
 * QueryEx call, the client object model or REST. Other servers go through a DMFServiceWrapper
 * built from the URL and the server resolved for it, and its XML is handed to WebServiceProcessing
 * or SearchUtility. Failures are mostly traced and become empty lists, null collections, null
 * licences or status codes. Timeout faults on child listing are rethrown instead.
 */
using UrlUtility = DMFUtilities.UrlUtility;
using miveRenSite = RallaVik.DMF.SharePointArtifacts.miveRenSite;
using DMFUtilities;
using RallaVik.DMF.LocalService.Licensing;
using RallaVik.DMF.LocalService.Search;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.DataContracts;
using RallaVik.DMF.ServiceTypes.Rest.Search;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Search;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF;
using Microsoft.SharePoint.Client;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net;
using System.ServiceModel;
using System.Xml;
using System.Xml.Linq;

namespace RallaVik.DMF.LocalService.Service
{
    /// <summary>
    /// local dMF service implementation
    /// </summary>
    public partial class LocalDMFService : ILocalDMFService, ILocalDMFServiceNoCallBack, IRegistryServices, IRegistryServicesNoCallBack
    {
        #region DMFService



        /// <summary>
        /// Gets the web children filtered.
        /// </summary>
        /// <param name="parentWeb">The parent web.</param>
        /// <param name="filter">The filter.</param>
        /// <param name="urlfilter">The urlfilter.</param>
        /// <param name="contentClassFilters">The content class filters.</param>
        /// <returns></returns>
        private List<miveRenArtifact> GetWebChildrenFiltered(miveRenWeb parentWeb, string filter, string urlfilter, List<string> contentClassFilters, bool isLite)
        {
            // Lite servers return straight from LiteServerUtils, so the NodestoTrigger count check
            // further down applies only to the non-lite path.
            try
            {
                if (isLite)
                {
                    return LiteServerUtils.GetWebChildren(parentWeb, filter, urlfilter, contentClassFilters);
                }

                // A null or empty filter list becomes an empty string. Otherwise the list is
                // comma-joined: ["STS_Web", "STS_List_*"] becomes "STS_Web,STS_List_*".
                var contentClassFiltersString = contentClassFilters == null || !contentClassFilters.Any() ? string.Empty : string.Join(",", contentClassFilters);

                // The wrapper is bound to the web's full path and to the server resolved from that
                // same path.
                var wrapper = new DMFServiceWrapper(parentWeb.FullPathString, ServiceUtils.GetServerFromUrl(parentWeb.FullPathString));
                var xmlResult = wrapper.GetChildrenOfCurrentWebFiltered(parentWeb.SiteID.ToString(), parentWeb.ID.ToString(), parentWeb.ServerPathUriString, filter, urlfilter, contentClassFiltersString);

                List<miveRenArtifact> webChildren = WebServiceProcessing.ProcessWebChildren(parentWeb, xmlResult);

                // The limit is strict. With NodestoTrigger set to 200, 200 children are returned
                // but 201 throw a WebTimeOutFault carrying the web's path and the count 201.
                if (webChildren.Count > DMFSettings.Current.NodestoTrigger.Value)
                {
                    throw new FaultException<WebTimeOutFault>(new WebTimeOutFault("Too many results", parentWeb.FullPathString, webChildren.Count), new FaultReason(string.Format("More than {0} webs at this location", DMFSettings.Current.NodestoTrigger.Value)));
                }

                return webChildren;

            }
            catch (FaultException<WebTimeOutFault> bullet)
            {
                // The fault thrown above lands here, is logged at information level and is
                // rethrown unchanged. This clause must stay ahead of the general catch, which
                // would otherwise turn it into an empty list.
                Trace.WriteInformation("FaultException<WebTimeOutFault> occured in GetWebChildrenFiltered method. Exception Message:" + bullet.Message);
                throw;
            }
            catch (Exception ex)
            {
                // Any other failure is logged and yields an empty list, so callers see the same
                // result for a failed call as for a web with no children.
                Trace.WriteError(string.Format("Failed to get children of web {0} {1}", parentWeb.DisplayText, ex));
                return new List<miveRenArtifact>();
            }
        }

        /// <summary>
        /// Pure delegation; licence lookup for each server happens in LicenceManager.
        /// </summary>
        public Dictionary<Server, RallaVikLicence> GetPEFServerLicences(List<Server> servers)
        {
            return LicenceManager.GetPEFServerLicences(servers);
        }
        /// <summary>
        /// Gets the web children.
        /// </summary>
        /// <param name="parentWeb">The parent web.</param>
        /// <param name="ignoreNodesToTrigger">if set to <c>true</c> [ignore nodes to trigger].</param>
        /// <returns></returns>
        public List<miveRenArtifact> GetWebChildren(miveRenWeb parentWeb, bool ignoreNodesToTrigger, bool getWebs, bool getLists)
        {
            // Lite mode is decided from the web's URL here, so callers of the public overload
            // never pass it.
            return GetWebChildren(parentWeb, ignoreNodesToTrigger, getWebs, getLists, DMFUtilities.ServerUtils.IsLite(parentWeb.FullPathString));
        }


        /// <summary>
        /// Gets the web children.
        /// </summary>
        /// <param name="parentWeb">The parent web.</param>
        /// <param name="ignoreNodesToTrigger">if set to <c>true</c> [ignore nodes to trigger].</param>
        /// <returns></returns>
        private List<miveRenArtifact> GetWebChildren(miveRenWeb parentWeb, bool ignoreNodesToTrigger, bool getWebs, bool getLists, bool isLite)
        {
            // The start time feeds the elapsed-time trace at the end. That trace is written on
            // success and on the empty-list fallback, but not when an exception is rethrown.
            DateTime start = DateTime.Now;
            List<miveRenArtifact> children;
            try
            {
                // The trailing slash is trimmed once so the lite helper and the wrapper both
                // receive the same form of the path.
                var fullPath = parentWeb.FullPathString.TrimEnd('/');

                if (isLite)
                {
                    // Only the lite branch uses ignoreNodesToTrigger; the non-lite branch below
                    // never reads it.
                    children = LiteServerUtils.GetWebChildren(fullPath, parentWeb.SiteID, ignoreNodesToTrigger, getWebs, getLists);
                }
                else
                {
                    var wrapper = new DMFServiceWrapper(fullPath, ServiceUtils.GetServerFromUrl(fullPath));
                    // Which call is made: getWebs true with getLists false asks for content class
                    // "STS_Web"; getWebs false asks for "STS_List_*" whatever getLists is; both
                    // true uses the unfiltered call. The unfiltered call passes the server URL
                    // derived from the path, not ServerPathUriString.
                    var xmlResult = !getWebs || !getLists ? wrapper.GetChildrenOfCurrentWebFiltered(parentWeb.SiteID.ToString(), parentWeb.ID.ToString(), parentWeb.ServerPathUriString, string.Empty, string.Empty, getWebs ? "STS_Web" : "STS_List_*") : wrapper.GetChildrenOfCurrentWeb(parentWeb.SiteID.ToString(), parentWeb.ID.ToString(), UrlUtility.GetServerUrlFromUrl(fullPath));
                    children = WebServiceProcessing.ProcessWebChildren(parentWeb, xmlResult);
                }
            }
            catch (FaultException bullet)
            {
                // This also catches FaultException<WebTimeOutFault>, because it derives from
                // FaultException. Every fault is logged as a warning and rethrown untouched.
                Trace.WriteWarning(string.Format("FaultException \t {0}", bullet.Reason));
                throw;
            }
            catch (Exception ex)
            {
                // A timeout fault that arrives wrapped as the InnerException of another exception
                // is rebuilt with the same detail, reason, code and action. It then reaches the
                // caller as the typed fault instead of being swallowed.
                var webtimeoutEx = ex.InnerException as FaultException<WebTimeOutFault>;
                if (webtimeoutEx != null)
                {
                    Trace.WriteWarning(string.Format("WebTimeOutFault Exception. Web Childen count may be too high. prompting for filter. {0}", webtimeoutEx));
                    throw new FaultException<WebTimeOutFault>(webtimeoutEx.Detail, webtimeoutEx.Reason, webtimeoutEx.Code, webtimeoutEx.Action);
                }

                // Other failures are logged only at information level and produce an empty list.
                Trace.WriteInformation(string.Format("Failed to get children of web {0} {1}", parentWeb.DisplayText, ex));
                children = new List<miveRenArtifact>();
            }

            DateTime end = DateTime.Now;
            Trace.WriteInformation("GetWebChildren Time: " + (end - start).TotalMilliseconds);
            return children;
        }
        /// <summary>
        /// Exposes the service's trace writer so callers can log through it.
        /// </summary>
        public void WriteInformation(string message)
        {
            Trace.WriteInformation(message);
        }

        /// <summary>
        /// Any exception from the licence lookup is logged with the joined codes and the farm's
        /// root path, and then null is returned, so callers must handle a null licence.
        /// </summary>
        public RallaVikLicence GetRallaVikLicence(List<string> licenceCodes, string farmUrl, bool refresh, bool? isLiteServer)
        {
            try
            {
                return GetLicenceFromLicenseManager(licenceCodes, farmUrl, refresh, isLiteServer);
            }
            catch (Exception ex)
            {
                Trace.WriteError(string.Format("Error getting valid licence for {0} on farm {1}. {2}",
                    string.Join(", ", licenceCodes), ServiceUtils.ResolvePathToRoot(farmUrl), ex));
                return null;
            }
        }
        public void ShowLicenseExpiringOrExpiredBalloon(List<string> licenseCodes,RallaVikLicence license)
        {
            LicenceManager.ShowLicenseExpiringOrExpiredBalloon(licenseCodes, license);
        }

        /// <summary>
        /// Gets the licence from the licence manager.
        /// </summary>
        /// <param name="licenceCodes">The licence codes.</param>
        /// <param name="farmUrl">The farm URL.</param>
        /// <param name="refresh">if set to <c>true</c> [refresh].</param>
        /// <returns></returns>
        private static RallaVikLicence GetLicenceFromLicenseManager(List<string> licenceCodes, string farmUrl, bool refresh, bool? isLiteServer)
        {
            RallaVikLicence rallavikLicenceResult;

            try
            {
                // A farm URL that resolves to no server is looked up by URL with the isLiteServer
                // hint. A known server uses the server overload, which takes no lite hint. An
                // exception in either path falls back to ServerCollection.Current[farmUrl]. An
                // exception from that fallback reaches GetRallaVikLicence, which returns null.
                var server = ServiceUtils.GetServerFromUrl(farmUrl);

                if (server == null)
                {
                    //get licence using url
                    rallavikLicenceResult = LicenceManager.GetLicence(farmUrl, licenceCodes, refresh, isLiteServer);
                }
                else
                { //get licence using known server
                    rallavikLicenceResult = LicenceManager.GetLicence(server, licenceCodes, refresh);
                }
            }
            catch
            {
                //get licence from the server collection by url because there was a problem finding the server
                rallavikLicenceResult = LicenceManager.GetLicence(ServerCollection.Current[farmUrl], licenceCodes, refresh);
            }


            return rallavikLicenceResult;
        }

        /// <summary>
        /// Gets the root site HTTP status code.
        /// </summary>
        /// <param name="serverUrl">The server URL.</param>
        /// <returns></returns>
        public HttpStatusCode GetRootSiteHttpStatusCode(string serverUrl)
        {
            // The root web is probed with a REST GET that selects only its Title. The HTTP status
            // of the reply, or one inferred from the failure, is the result.
            try
            {
                // Trimming avoids a double slash: a server URL ending in "/" still yields
                // ".../_api/web?$select=Title".
                var rootWebUrl = serverUrl.TrimEnd('/');

                var request = mvWebRequest.CreateJSONGET(rootWebUrl + "/_api/web?$select=Title", rootWebUrl);
                // The verbose OData JSON format is requested explicitly in the Accept header.
                request.Accept = "application/json;odata=verbose";

                using (var response = (HttpWebResponse)request.GetResponse())
                {
                    // A null response is reported as BadRequest rather than throwing.
                    if (response == null)
                        return HttpStatusCode.BadRequest;
                    return response.StatusCode;
                }
            }
            catch (Exception ex)
            {
                // A WebException that carries an HTTP response returns that response's own status,
                // such as 401 or 404, and disposes it. A non-HTTP response is disposed before the
                // message checks below.
                if (ex is WebException wex)
                {
                    if (wex.Response is HttpWebResponse response)
                    {
                        using (response) return response.StatusCode;
                    }
                    wex.Response?.Dispose();
                }

                // Without an HTTP status, the exception text decides the result: text containing
                // "NotFound" maps to 404, which is checked first. Text containing "Unable to sign
                // in" maps to 401. Anything else falls back to BadRequest.
                if (ex.Message?.IndexOf("NotFound", StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    return HttpStatusCode.NotFound;
                }

                if (ex.Message?.IndexOf("Unable to sign in", StringComparison.CurrentCultureIgnoreCase) >= 0)
                {
                    return HttpStatusCode.Unauthorized;
                }

                return HttpStatusCode.BadRequest;
            }
        }
        /// <summary>
        /// Updates the lite item.
        /// </summary>
        /// <param name="webUrl">The web URL.</param>
        /// <param name="listId">The list id.</param>
        /// <param name="itemId">The item id.</param>
        /// <param name="propertyXml">The property XML.</param>
        /// <param name="handleCheckoutCheckin">if set to <c>true</c> [handleCheckoutCheckin].</param>
        public void UpdateLiteItem(string webUrl, Guid listId, int itemId, string propertyXml, bool handleCheckoutCheckin)
        {
            // HandleCheckoutCheckin must be set before Update runs, and the updater is disposed
            // once the update finishes or throws.
            using (ListItemUpdater _tool = new ListItemUpdater(webUrl, listId, itemId, propertyXml))
            {
                _tool.HandleCheckoutCheckin = handleCheckoutCheckin;
                _tool.Update();
            }
        }
        /// <summary>
        /// Content types are read for one list through the client object model and returned keyed
        /// by Id.
        /// </summary>
        public SerializableDictionary<string, miveRenContentType> GetLiteContentTypes(string weburl, miveRenSite site, ImvSpList list)
        {
            var contenttypes = new SerializableDictionary<string, miveRenContentType>();
            using (var ctx = new miveRenClientContext(weburl, false))
            {
                // The web, the list found by Id and its content types are all queued first and
                // then fetched in one ExecuteQuery round trip. The foreach below relies on
                // ContentTypes having been loaded.
                ctx.Load(ctx.Web);
                var clientlist = ctx.Web.Lists.GetById(list.Id);
                ctx.Load(clientlist);
                ctx.Load(clientlist.ContentTypes);
                ctx.ExecuteQuery();
                foreach (var contenttype in clientlist.ContentTypes)
                {
                    // A null site or an empty site path gives each content type a null site;
                    // otherwise a site object is built from the site's URI.
                    var _tmp = new miveRenContentType(contenttype.SchemaXml, list, string.IsNullOrEmpty(site?.FullPathString) ? null : new RallaVik.SharePoint.Types.miveRenSite(new Uri(site.FullPathString)));
                    // Content types are keyed by the Id that miveRenContentType reads from the schema
                    // XML. If two share an Id, only the first is kept, so Add never throws for a
                    // duplicate key.
                    if (!contenttypes.ContainsKey(_tmp.Id))
                        contenttypes.Add(_tmp.Id, _tmp);
                }
            }
            return contenttypes;

        }

        /// <summary>
        /// Both folder lookups delegate to LiteServerUtils, one by server-relative URL and one by
        /// list Id and item Id.
        /// </summary>
        public RallaVik.DMF.SharePointArtifacts.miveRenFolder GetFolderByServerRelativeUrl(string webUrl, string folderServerRelativeUrl)
        {
            return LiteServerUtils.GetFolderByServerRelativeUrl(webUrl, folderServerRelativeUrl);
        }
        public RallaVik.DMF.SharePointArtifacts.miveRenFolder GeFolderById(string webUrl, Guid listId, int listItemId)
        {
            return LiteServerUtils.GetFolderById(webUrl, listId, listItemId);
        }
        /// <summary>
        /// The four search methods share one shape. The lite branch runs the SQL through QueryEx on
        /// the mask's ServerLocation and ignores siteURL, trimDuplicates and enableStemming. The
        /// other branch calls the wrapper built for siteURL. Either way the collection is filled
        /// and the raw XML goes out through result.
        /// </summary>
        public IDMFItemsCollection SearchSharePoint2(SearchFilter currentFilter, string siteURL, string sql, bool trimDuplicates, bool enableStemming, out string result)
        {
            IDMFItemsCollection collection = new DMFItemsCollection();
            result = string.Empty;
            try
            {
                if (currentFilter.Mask.isLite)
                {
                    RallaVik.SharePoint.WebServices.Core.SearchService wrapper = new RallaVik.SharePoint.WebServices.DMF.SearchService(currentFilter.Mask.ServerLocation);
                    DataSet dsResults = wrapper.QueryEx(sql);
                    // TotalRows and IsTotalRowsExact are copied from the relevantresults table's
                    // extended properties onto the root element. Element("Results") expects the
                    // DataSet XML's root to be named Results; otherwise this throws and the method
                    // returns null.
                    XDocument XDoc = XDocument.Parse(dsResults.GetXml());
                    if (dsResults.Tables["relevantresults"] != null)
                    {
                        if (dsResults.Tables["relevantresults"].ExtendedProperties["TotalRows"] != null)
                            XDoc.Element("Results").SetAttributeValue("TotalRows", dsResults.Tables["relevantresults"].ExtendedProperties["TotalRows"].ToString());

                        if (dsResults.Tables["relevantresults"].ExtendedProperties["IsTotalRowsExact"] != null)
                            XDoc.Element("Results").SetAttributeValue("IsTotalRowsExact", dsResults.Tables["relevantresults"].ExtendedProperties["IsTotalRowsExact"].ToString());
                    }

                    // Each RelevantResults element is one result row; the Select is an identity
                    // projection.
                    IEnumerable<XElement> res = XDoc.Descendants("RelevantResults").Select(p => { return p; });
                    SearchUtility.ProcessSearchResults(currentFilter, collection, res);
                    // result is taken from the DataSet again, so it lacks the TotalRows and
                    // IsTotalRowsExact attributes added to XDoc above.
                    result = dsResults.GetXml();
                }
                else
                {
                    var wrapper = new RallaVik.DMF.LocalService.Service.DMFServiceWrapper(siteURL, RallaVik.DMF.LocalService.Utilities.ServiceUtils.GetServerFromUrl(siteURL));
                    XmlNode rawResults = wrapper.searchSharePoint2(siteURL, sql, trimDuplicates, enableStemming);
                    // Non-lite results arrive as SearchData elements. The mask's field-name
                    // mappings are added to the collection before the rows are processed.
                    IEnumerable<XElement> resultsoriginal = XDocument.Parse(rawResults.OuterXml).Descendants("SearchData").Select(p => { return p; });
                    SearchUtility.AddFieldNameMappingsFromSearchMaskFields(currentFilter, collection);
                    SearchUtility.ProcessSearchResults(currentFilter, collection, resultsoriginal);
                    result = rawResults.OuterXml;
                }
            }
            catch (Exception ex)
            {
                // On any error the collection becomes null. result keeps its empty string, because
                // it is assigned only after processing succeeds.
                DMFUtilities.Trace.WriteError("searchSharePoint2 - Error retrieving search results " + ex.ToString());
                collection = null;
            }
            return collection;
        }
        

        /// <summary>
        /// The lite branch here is identical to SearchSharePoint2's and ignores start, count,
        /// refiners and refinertoken. Only the wrapper call passes paging and refiners through.
        /// </summary>
        public RallaVik.DMF.Types.IDMFItemsCollection SearchSharePointWithRefiners(RallaVik.DMF.WPFExtensions.SearchFilter currentFilter, string siteURL, string sql, bool trimDuplicates, bool enableStemming, int start, int count, string refiners, string refinertoken, out string result)
        {
            IDMFItemsCollection collection = new DMFItemsCollection();
            result = string.Empty;
            try
            {
                if (currentFilter.Mask.isLite)
                {
                    RallaVik.SharePoint.WebServices.Core.SearchService wrapper = new RallaVik.SharePoint.WebServices.DMF.SearchService(currentFilter.Mask.ServerLocation);
                    DataSet dsResults = wrapper.QueryEx(sql);
                    XDocument XDoc = XDocument.Parse(dsResults.GetXml());
                    if (dsResults.Tables["relevantresults"] != null)
                    {
                        if (dsResults.Tables["relevantresults"].ExtendedProperties["TotalRows"] != null)
                            XDoc.Element("Results").SetAttributeValue("TotalRows", dsResults.Tables["relevantresults"].ExtendedProperties["TotalRows"].ToString());

                        if (dsResults.Tables["relevantresults"].ExtendedProperties["IsTotalRowsExact"] != null)
                            XDoc.Element("Results").SetAttributeValue("IsTotalRowsExact", dsResults.Tables["relevantresults"].ExtendedProperties["IsTotalRowsExact"].ToString());
                    }

                    IEnumerable<XElement> res = XDoc.Descendants("RelevantResults").Select(p => { return p; });
                    SearchUtility.ProcessSearchResults(currentFilter, collection, res);
                    result = dsResults.GetXml();
                }
                else
                {
                    var wrapper = new RallaVik.DMF.LocalService.Service.DMFServiceWrapper(siteURL, RallaVik.DMF.LocalService.Utilities.ServiceUtils.GetServerFromUrl(siteURL));
                    XmlNode rawResults = wrapper.searchSharePointWithRefiners(siteURL, sql, trimDuplicates, enableStemming, start, count, refiners, refinertoken);
                    IEnumerable<XElement> resultsoriginal = XDocument.Parse(rawResults.OuterXml).Descendants("SearchData").Select(p => { return p; });
                    SearchUtility.AddFieldNameMappingsFromSearchMaskFields(currentFilter, collection);
                    SearchUtility.ProcessSearchResults(currentFilter, collection, resultsoriginal);
                    result = rawResults.OuterXml;
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError("SearchSharePoint2paged - Error retrieving search results " + ex.ToString());
                collection = null;
            }
            return collection;
        }
       
        /// <summary>
        /// Same flow as the methods above. Paging by start and count reaches the wrapper call only;
        /// the lite branch runs the SQL unchanged.
        /// </summary>
        public RallaVik.DMF.Types.IDMFItemsCollection SearchSharePoint2paged(RallaVik.DMF.WPFExtensions.SearchFilter currentFilter, string siteURL, string sql, bool trimDuplicates, bool enableStemming, int start, int count, out string result)
        {
            IDMFItemsCollection collection = new DMFItemsCollection();
            result = string.Empty;
            try
            {
                if (currentFilter.Mask.isLite)
                {
                    RallaVik.SharePoint.WebServices.Core.SearchService wrapper = new RallaVik.SharePoint.WebServices.DMF.SearchService(currentFilter.Mask.ServerLocation);
                    DataSet dsResults = wrapper.QueryEx(sql);
                    XDocument XDoc = XDocument.Parse(dsResults.GetXml());
                    if (dsResults.Tables["relevantresults"] != null)
                    {
                        if (dsResults.Tables["relevantresults"].ExtendedProperties["TotalRows"] != null)
                            XDoc.Element("Results").SetAttributeValue("TotalRows", dsResults.Tables["relevantresults"].ExtendedProperties["TotalRows"].ToString());

                        if (dsResults.Tables["relevantresults"].ExtendedProperties["IsTotalRowsExact"] != null)
                            XDoc.Element("Results").SetAttributeValue("IsTotalRowsExact", dsResults.Tables["relevantresults"].ExtendedProperties["IsTotalRowsExact"].ToString());
                    }

                    IEnumerable<XElement> res = XDoc.Descendants("RelevantResults").Select(p => { return p; });
                    SearchUtility.ProcessSearchResults(currentFilter, collection, res);
                    result = dsResults.GetXml();                    
                }
                else
                {   
                    var wrapper = new RallaVik.DMF.LocalService.Service.DMFServiceWrapper(siteURL, RallaVik.DMF.LocalService.Utilities.ServiceUtils.GetServerFromUrl(siteURL));
                    XmlNode rawResults = wrapper.searchSharePoint2paged(siteURL, sql, trimDuplicates, enableStemming, start, count);
                    IEnumerable<XElement> resultsoriginal = XDocument.Parse(rawResults.OuterXml).Descendants("SearchData").Select(p => { return p; });
                    SearchUtility.AddFieldNameMappingsFromSearchMaskFields(currentFilter, collection);
                    SearchUtility.ProcessSearchResults(currentFilter, collection, resultsoriginal);
                    result = rawResults.OuterXml;
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError("SearchSharePoint2paged - Error retrieving search results " + ex.ToString());
                collection = null;
            }
            return collection;
        }

      

        public IDMFItemsCollection SearchWithSortLocation(SearchFilter currentFilter, string siteURL, string sql, bool trimDuplicates, bool enableStemming, int start, int count, string sort, string location, out string result)
        {
            IDMFItemsCollection collection = new DMFItemsCollection();
            result = string.Empty;
            try
            {
                // Only this search method swaps the user-name placeholder in the SQL, and it does
                // so before either branch runs.
                sql = SearchUtility.ExchangePlaceholderWithUserName(siteURL, sql);
                if (currentFilter.Mask.isLite)
                {
                    RallaVik.SharePoint.WebServices.Core.SearchService wrapper = new RallaVik.SharePoint.WebServices.DMF.SearchService(currentFilter.Mask.ServerLocation);
                    DataSet dsResults = wrapper.QueryEx(sql);
                    XDocument XDoc = XDocument.Parse(dsResults.GetXml());
                    if (dsResults.Tables["relevantresults"] != null)
                    {
                        if (dsResults.Tables["relevantresults"].ExtendedProperties["TotalRows"] != null)
                            XDoc.Element("Results").SetAttributeValue("TotalRows", dsResults.Tables["relevantresults"].ExtendedProperties["TotalRows"].ToString());

                        if (dsResults.Tables["relevantresults"].ExtendedProperties["IsTotalRowsExact"] != null)
                            XDoc.Element("Results").SetAttributeValue("IsTotalRowsExact", dsResults.Tables["relevantresults"].ExtendedProperties["IsTotalRowsExact"].ToString());                        
                    }
                    
                    IEnumerable<XElement> res = XDoc.Descendants("RelevantResults").Select(p => { return p; });
                    SearchUtility.ProcessSearchResults(currentFilter, collection, res);                    
                    result = dsResults.GetXml();
                }
                else
                {
                    var wrapper = new RallaVik.DMF.LocalService.Service.DMFServiceWrapper(siteURL, RallaVik.DMF.LocalService.Utilities.ServiceUtils.GetServerFromUrl(siteURL));
                    XmlNode rawResults = wrapper.searchWithSortLocation(siteURL, sql, trimDuplicates, enableStemming, start, count, sort, location);
                    IEnumerable<XElement> resultsoriginal = XDocument.Parse(rawResults.OuterXml).Descendants("SearchData").Select(p => { return p; });
                    SearchUtility.AddFieldNameMappingsFromSearchMaskFields(currentFilter, collection);
                    SearchUtility.ProcessSearchResults(currentFilter, collection, resultsoriginal);
                    result = rawResults.OuterXml;
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError("SearchWithSortLocation - Error retrieving search results " + ex.ToString());
                collection = null;
            }
            return collection;
        }

        /// <summary>
        /// Search using sharepoint 2013 REST
        /// </summary>
        /// <param name="currentFilter"></param>
        /// <param name="siteURL"></param>
        /// <param name="start"></param>
        /// <param name="count"></param>
        /// <param name="refiners"></param>
        /// <param name="refinertoken"></param>
        /// <param name="sort"></param>
        /// <param name="location"></param>
        /// <param name="totalrows"></param>
        /// <param name="istotalrowsexact"></param>
        /// <param name="refinerdata"></param>
        public IDMFItemsCollection SearchUsingREST(SearchFilter currentFilter, string siteURL, int start, int count, string refiners, string refinertoken, string sort, string location, out int totalrows, out bool istotalrowsexact, out List<ClientOnlyRefiner> refinerdata)
        {
            // All out values are set up front, so an early return or a failure still hands back 0,
            // false and an empty refiner list. istotalrowsexact stays false throughout this
            // method.
            IDMFItemsCollection collection = new DMFItemsCollection();
            istotalrowsexact = false;
            totalrows = 0;
            refinerdata = new List<ClientOnlyRefiner>();
            
            try
            {
                // Non-lite servers get an empty collection without any query being sent.
                if (!currentFilter.Mask.isLite)
                {
                    return collection;
                }              

                string urlBase = GetWebUrlFromUrl(currentFilter.Mask.ServerLocation).TrimEnd('/');
                var uri = CreateRestSearchUri(currentFilter, urlBase, start, count, refiners, refinertoken, sort);
                // The search is a JSON GET on the built URI, with the trimmed base URL passed as
                // the second argument.
                var results = RequestHelper.GetJsonRequestData<SearchResults>(uri, urlBase);
                refinerdata = GetRefinersFromSearchResults(results);
                // Placeholder mappings for each selected field are added before the results are
                // filled in. Mappings still null afterwards are removed after totalrows is read.
                SearchUtility.AddSearchFieldNameMappingsPlaceHolders(collection.FieldNameMappings, currentFilter.Mask.SelectedFields.Keys.ToList());
                AddSearchResultsToCollection(results, collection, currentFilter);

                // Full primary and secondary query results are serialized to the trace only at
                // Diagnostic level.
                if (Trace.Level == TraceLevel.Diagnostic)
                {
                    Trace.WriteInformation(string.Format("SearchClientOnly \rElapsedTime:{0} PrimaryQueryResult: {1} \tSecondaryQueryResults:{2}",
                        results.query.ElapsedTime, JsonConvert.SerializeObject(results.query.PrimaryQueryResult),
                        JsonConvert.SerializeObject(results.query.SecondaryQueryResults)));
                }
                // totalrows comes from the primary query's relevant results.
                totalrows = results.query.PrimaryQueryResult.RelevantResults.TotalRows;
                SearchUtility.RemoveNullFieldNameMappings(collection.FieldNameMappings);
            }
            catch (Exception exp)
            {
                // Failures are logged and swallowed. The collection returned may be partly filled,
                // and refinerdata may already hold the refiners, while totalrows stays 0.
                Trace.WriteError(exp);
            }

            return collection;           
        }

        /// <summary>
        /// The URI is the trimmed web URL followed by "/_api/search/query?" and the query string
        /// built by SearchUtility. A web URL ending in "/sites/a/" gives
        /// ".../sites/a/_api/search/query?" plus that query.
        /// </summary>
        public string CreateRestSearchUri(SearchFilter currentFilter, string webUrl, int start, int count, string refiners, string refinerToken, string sort)
        {
            var sqlData = SearchUtility.GetSqlWhereForRestSearchQuery(currentFilter, webUrl, start, count, refiners, refinerToken, sort);
            return webUrl.TrimEnd('/') + "/_api/search/query?" + sqlData;

        }

        #endregion DMFService

    }
}
