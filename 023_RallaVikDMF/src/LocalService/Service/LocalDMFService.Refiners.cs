/*
 * Turns SharePoint search responses into item collections and refiner lists for the client, and
 * builds a file item together with its list metadata from a file URL. The two search entry points
 * branch on the mask's isLite flag. The lite branch sends the query to a search web service,
 * copies the total-row figures onto the result XML and passes the RelevantResults elements to
 * SearchUtility.ProcessSearchResults. The other branch goes through DMFServiceWrapper and builds
 * one SPSearchResultItem per SearchData element, each with a culture LCID.
 * CreateItemAndListFromFilePath first checks a five-second cache and then runs five requests in
 * parallel that share one CancellationTokenSource. It waits for all of them and combines their
 * results into an ItemWithList, which it caches again. Failures come back as null collections or
 * null items rather than exceptions.
 */
using DMFUtilities;
using RallaVik.DMF.LocalService.Search;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.Outlook;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.Rest.Search;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Types;
using RallaVik.DMF.Utilities;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Search.Query;
using Microsoft.SharePoint.Client.Taxonomy;
using Microsoft.SharePoint.Client.UserProfiles;
using Newtonsoft.Json;
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Linq.Expressions;
using System.Net;
using System.Net.Sockets;
using System.Runtime.Caching;
using System.Security.Cryptography;
using System.ServiceModel;
using System.ServiceModel.Activation;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Windows;
using System.Windows.Forms;
using System.Xml.Linq;
using Timer = System.Threading.Timer;

namespace RallaVik.DMF.LocalService.Service
{
    public partial class LocalDMFService : ILocalDMFService, ILocalDMFServiceNoCallBack, IRegistryServices, IRegistryServicesNoCallBack
    {
        /// <summary>
        /// Parses the refiners in search results and returns a list of standard refiner that the DMF client can consume
        /// </summary>
        private static List<ClientOnlyRefiner> GetRefinersFromSearchResults(SearchResults searchResults)
        {
            // Stays empty when the search results carry no refiners, so callers always get a list,
            // never null.
            List<ClientOnlyRefiner> refList = new List<ClientOnlyRefiner>();
            // Convert.ToBoolean(object) returns false for null, so if any link in the
            // null-conditional chain is null the whole test is false and the loop is skipped.
            if (Convert.ToBoolean(searchResults.query.PrimaryQueryResult?.RefinementResults?.Refiners?.results.Any()))
            {
                foreach (var refiner in searchResults.query.PrimaryQueryResult.RefinementResults.Refiners.results)
                {
                    // One ClientOnlyRefiner per refiner name, holding one entry per refinement
                    // value.
                    ClientOnlyRefiner newRef = new ClientOnlyRefiner(refiner.Name);
                    foreach (var entry in refiner.Entries.results)
                    {
                        // RefinementCount arrives as a string and goes through long.Parse, e.g.
                        // "42" becomes 42; an empty or non-numeric count throws out of this
                        // method.
                        ClientOnlyRefinerEntry newEntry = new ClientOnlyRefinerEntry(long.Parse(entry.RefinementCount), entry.RefinementName, entry.RefinementToken, entry.RefinementValue);
                        newRef.RefinerEntries.Add(newEntry);
                    }
                    refList.Add(newRef);
                }
            }
            return refList;
        }
        /// <summary>
        /// Adds every row of the primary relevant-results table; PrimaryQueryResult and its table
        /// must be present, since nothing here checks them for null.
        /// </summary>
        private static void AddSearchResultsToCollection(SearchResults searchResults, IDMFItemsCollection itemsCollection, SearchFilter currentFilter)
        {
            foreach (var result in searchResults.query.PrimaryQueryResult.RelevantResults.Table.Rows.results)
            {
                // Rows are handled one at a time, so a row that fails to convert is only skipped
                // and the rest still go in.
                AddSearchResultToCollection(result, itemsCollection, currentFilter);
            }
        }

        /// <summary>
        /// Wraps a REST search row in an SPSearchResultItem built from the mask's selected fields
        /// and the row's culture, then adds it; any exception is traced as a warning and only that
        /// row is dropped.
        /// </summary>
        private static void AddSearchResultToCollection(RallaVik.DMF.ServiceTypes.Rest.Search.Row row, IDMFItemsCollection itemsCollection, SearchFilter currentFilter)
        {
            try
            {
                int culture = GetCultureLcid(row, currentFilter);
                SPSearchResultItem searchResult = new SPSearchResultItem(row, currentFilter.Mask.SelectedFields, currentFilter.WebAppUrl, culture);
                // Registers the item's field names in the collection's mappings before the item is
                // added, so every field an item carries has a mapping entry.
                RallaVik.DMF.LocalService.Search.SearchUtility.EnsureFieldsInFieldNameMappings(itemsCollection.FieldNameMappings, searchResult.Fields);
                itemsCollection.ItemsCollection.Add(searchResult);
            }
            catch (Exception ex)
            {
                Trace.WriteWarning(ex.ToString());
            }
        }

        /// <summary>
        /// Resolves the LCID for a row: web-application culture when there is no Path cell, then
        /// the row's Culture cell, then the thread culture.
        /// </summary>
        private static int GetCultureLcid(RallaVik.DMF.ServiceTypes.Rest.Search.Row row, SearchFilter currentFilter)
        {
            try
            {
                // A row without a Path cell takes the culture of the web application, found
                // through the server registered for WebAppUrl.
                if (row.Cells.results.FirstOrDefault(r => r.Key == "Path") == null)
                    return CultureInfoUtils.GetCultureInfo(currentFilter.WebAppUrl, ServerCollection.Current[currentFilter.WebAppUrl], true).LCID;

                // The Culture cell holds a culture name, e.g. "de-DE", which CultureInfo turns
                // into LCID 1031.
                var cult = row.Cells.results.FirstOrDefault(r => r.Key == "Culture");
                if (cult != null && !string.IsNullOrEmpty(cult.Value))
                    return new CultureInfo(cult.Value).LCID;
                else
                    return Thread.CurrentThread.CurrentCulture.LCID;
            }
            catch
            {
                // Any failure, such as an unknown culture name or no server entry for the URL,
                // falls back to the thread culture.
                return Thread.CurrentThread.CurrentCulture.LCID;
            }
        }

        /// <summary>
        /// Acts only when the mask is lite; otherwise the method returns an empty collection and an
        /// empty result. On success, result holds the search XML with the total-row attributes
        /// added.
        /// </summary>
        public IDMFItemsCollection SearchClientOnly(SearchFilter currentFilter, string siteURL, string sql, int start, int count, string refiners, string refinertoken, string sort, string location, out string result)
        {
            IDMFItemsCollection collection = new DMFItemsCollection();
            result = string.Empty;
            try
            {

                if (currentFilter.Mask.isLite)
                {
                    // The user-name placeholder in the query is replaced with the user for siteURL
                    // before the query is sent anywhere.
                    var searchSql = Search.SearchUtility.ExchangePlaceholderWithUserNameInSearchQueryXml(siteURL, sql);

                    var ss = new RallaVik.SharePoint.WebServices.DMF.SearchService(currentFilter.Mask.ServerLocation);
                    Trace.WriteInformation("SearchClientOnly - Search query: " + searchSql);
                    DataSet searchResultsDataSet;

                    // Runs the query text through a CSOM KeywordQuery with query rules disabled;
                    // the context is disposed at the end of the block, and the collection is built
                    // from the web service call that follows.
                    using (RallaVik.SharePoint.WebServices.Core.miveRenClientContext cc = new RallaVik.SharePoint.WebServices.Core.miveRenClientContext(currentFilter.Mask.ServerLocation, false))
                    {
                        var kq = new KeywordQuery(cc);
                        kq.QueryText = searchSql;
                        kq.EnableQueryRules = false;
                        var exec = new SearchExecutor(cc);
                        exec.ExecuteQuery(kq);
                        cc.ExecuteQuery();
                    }
                    // QueryEx returns a DataSet, which is serialized to XML and parsed so it can
                    // be edited.
                    searchResultsDataSet = ss.QueryEx(searchSql);
                    var xDoc = XDocument.Parse(searchResultsDataSet.GetXml());
                    Trace.WriteInformation("SearchClientOnly - Search results: " + searchResultsDataSet.GetXml());
                    // TotalRows and IsTotalRowsExact sit as extended properties on the
                    // relevantresults table; copying them onto the root Results element lets the
                    // XML returned in result carry them.
                    if (searchResultsDataSet.Tables["relevantresults"] != null)
                    {
                        if (searchResultsDataSet.Tables["relevantresults"].ExtendedProperties["TotalRows"] != null)
                        {
                            // Element("Results") expects the root to be named Results; if it
                            // isn't, the null reference is caught below and the collection becomes
                            // null.
                            xDoc.Element("Results").SetAttributeValue("TotalRows", searchResultsDataSet.Tables["relevantresults"].ExtendedProperties["TotalRows"].ToString());
                        }
                        if (searchResultsDataSet.Tables["relevantresults"].ExtendedProperties["IsTotalRowsExact"] != null)
                        {
                            xDoc.Element("Results").SetAttributeValue("IsTotalRowsExact", searchResultsDataSet.Tables["relevantresults"].ExtendedProperties["IsTotalRowsExact"].ToString());
                        }
                    }

                    // Every RelevantResults element, at any depth, is passed on together for
                    // conversion into items.
                    IEnumerable<XElement> results = from el in xDoc.Descendants("RelevantResults") where el != null select el;
                    RallaVik.DMF.LocalService.Search.SearchUtility.ProcessSearchResults(currentFilter, collection, results);
                    // Set last, so result holds XML only when every earlier step succeeded.
                    result = xDoc.ToString();
                }
            }
            catch (Exception ex)
            {
                // On any failure the collection is null and result is still the empty string.
                Trace.WriteError("SearchClientOnly - Error retrieving search results " + ex.ToString());
                collection = null;
            }
            return collection;
        }

        /// <summary>
        /// Builds a new request from the given request's URL, adds a bearer token for webUrl and
        /// OData 3.0 headers, and returns the atom/XML response as an XDocument. The response and
        /// its stream are disposed once loaded.
        /// </summary>
        private static async Task<XDocument> GetCheckedOutFilesXML(RallaVik.SharePoint.WebServices.Core.mvWebRequest clientRequest, string webUrl)
        {
            // Drops the paging limit, e.g. ".../items?$select=Id&$top=100" becomes
            // ".../items?$select=Id"; a "$top=100" that directly follows "?" has no leading "&"
            // and stays.
            var nextLink = clientRequest.Url.AbsoluteUri.Replace("&$top=100", "");
            var webrequest = WebRequest.Create(nextLink) as HttpWebRequest;
            webrequest.Headers.Add("X-Requested-With", "");
            // The token is requested for the web URL and for its host and port with slashes
            // trimmed.
            string AccessToken = DMFServiceWrapper.GetAccessToken(webUrl, DMFUtilities.DMFStringProcessing.GetPathHostPort(webUrl).Trim('/'));
            webrequest.Headers.Add("Authorization", "Bearer " + AccessToken);
            webrequest.Headers.Add("Prefer", "HonorNonIndexedQueriesWarningMayFailRandomly");
            webrequest.Accept = "application/atom+xml,application/xml";
            webrequest.Headers.Add("odata-version", "3.0");

            using (var httpResponse = await webrequest.TryGetResponseAsync())
            using (Stream responseStream = httpResponse.GetResponseStream())
            {
                return XDocument.Load(responseStream);
            }
        }

        /// <summary>
        /// The lite branch does the same as SearchClientOnly but without the CSOM query. The other
        /// branch passes paging, stemming, duplicate trimming, sort and location to the DMF wrapper
        /// and sets result to the wrapper's raw XML. Any failure returns null.
        /// </summary>
        public IDMFItemsCollection SearchSPRefinersAndSortingLocation(SearchFilter currentFilter, string siteURL, string sql, bool trimDuplicates, bool enableStemming, int start, int count, string refiners, string refinertoken, string sort, string location, out string result)
        {
            IDMFItemsCollection collection = new DMFItemsCollection();
            result = string.Empty;
            try
            {
                if (currentFilter.Mask.isLite)
                {
                    var searchSql = Search.SearchUtility.ExchangePlaceholderWithUserNameInSearchQueryXml(siteURL, sql);

                    var ss = new RallaVik.SharePoint.WebServices.DMF.SearchService(currentFilter.Mask.ServerLocation);
                    Trace.WriteInformation("SearchSPRefinersAndSortingLocation - Search query: " + searchSql);
                    var searchResultsDataSet = ss.QueryEx(searchSql);
                    var xDoc = XDocument.Parse(searchResultsDataSet.GetXml());
                    Trace.WriteInformation("SearchSPRefinersAndSortingLocation - Search results: " + searchResultsDataSet.GetXml());
                    if (searchResultsDataSet.Tables["relevantresults"] != null)
                    {
                        if (searchResultsDataSet.Tables["relevantresults"].ExtendedProperties["TotalRows"] != null)
                        {
                            xDoc.Element("Results").SetAttributeValue("TotalRows", searchResultsDataSet.Tables["relevantresults"].ExtendedProperties["TotalRows"].ToString());
                        }
                        if (searchResultsDataSet.Tables["relevantresults"].ExtendedProperties["IsTotalRowsExact"] != null)
                        {
                            xDoc.Element("Results").SetAttributeValue("IsTotalRowsExact", searchResultsDataSet.Tables["relevantresults"].ExtendedProperties["IsTotalRowsExact"].ToString());
                        }
                    }

                    IEnumerable<XElement> results = from el in xDoc.Descendants("RelevantResults") where el != null select el;
                    RallaVik.DMF.LocalService.Search.SearchUtility.ProcessSearchResults(currentFilter, collection, results);
                    result = xDoc.ToString();
                }
                else
                {
                    // Non-lite branch: the server comes from siteURL, and refiners is lower-cased
                    // before the call, so a null refiners string throws and ends as a null
                    // collection.
                    var server = ServiceUtils.GetServerFromUrl(siteURL);

                    var IDMF = new DMFServiceWrapper(siteURL, server);
                    var searchResults = IDMF.searchSharePointWithRefinersAndSortingLocation(siteURL, sql, trimDuplicates, enableStemming, start, count, refiners.ToLower(), refinertoken, sort, location);
                    XDocument xDoc = XDocument.Parse(searchResults.OuterXml);
                    // Each SearchData element becomes one item in the collection.
                    IEnumerable<XElement> results = from el in xDoc.Descendants("SearchData") where el != null select el;
                    // Field-name mappings are taken once from the search mask's fields, not from
                    // each item.
                    Search.SearchUtility.AddFieldNameMappingsFromSearchMaskFields(currentFilter, collection);
                    // Every path through the loop body below reassigns this before it is used.
                    int cultureLcid = 0;
                    foreach (XElement element in results)
                    {
                        
                        try
                        {
                            // The path is read from a Path or a PATH element; if neither exists or
                            // the value is not a valid URI, the exception is caught and the item
                            // is still added with the thread culture.
                            var path = element?.Descendants("Path")?.FirstOrDefault()?.Value ?? element.Descendants("PATH").FirstOrDefault().Value;
                            var pathtouse = new Uri(path);
                            var folderpath = pathtouse.AbsoluteUri;
                            if ((System.IO.Path.HasExtension(folderpath)))
                                folderpath = folderpath.Replace(System.IO.Path.GetFileName(pathtouse.AbsoluteUri), "");
                            var webUrl = element.Descendants("SpWebUrl")?.FirstOrDefault()?.Value ?? "";
                            // A non-empty Culture element is read as a culture name; when it is
                            // absent or empty, the thread culture is used.
                            if (element.Descendants("Culture")?.FirstOrDefault() != null && !string.IsNullOrEmpty(element.Descendants("Culture")?.FirstOrDefault()?.Value))
                                cultureLcid = new CultureInfo(element.Descendants("Culture")?.FirstOrDefault()?.Value).LCID;
                            else
                                cultureLcid = Thread.CurrentThread.CurrentCulture.LCID;

                        }
                        catch
                        {
                            cultureLcid = Thread.CurrentThread.CurrentCulture.LCID;
                        }
                        // Added even when culture detection failed, since the catch above only
                        // changes the LCID.
                        SPSearchResultItem searchResult = new SPSearchResultItem(element, currentFilter.Mask.SelectedFields, currentFilter.WebAppUrl, cultureLcid);
                        collection.ItemsCollection.Add(searchResult);
                    }
                    // Returns the wrapper's XML unchanged; the items are built from a parsed copy
                    // of it.
                    result = searchResults.OuterXml;
                }
            }
            catch (Exception ex)
            {
                Trace.WriteError("SearchSPRefinersAndSortingLocation - Error retrieving search results " + ex.ToString());
                collection = null;
            }
            return collection;
        }

        /// <summary>
        /// Returns null when the file does not exist, when no ParentList link is found, or when any
        /// step throws. Otherwise returns the item, its basic list and its REST list, cached for
        /// five seconds under the unique id.
        /// </summary>
        public ItemWithList CreateItemAndListFromFilePath(string Url, string webUrl, string uniqueId, string listId, RallaVik.DMF.ServiceTypes.Server server, RallaVik.DMF.ServiceTypes.Rest.List listFieldData)
        {
            // Braces are stripped from the id, so "{abc}" and "abc" share one cache entry.
            var cacheKey = LocalServiceCache.BuildCacheKey("Item", uniqueId.TrimStart('{').TrimEnd('}'));
            if (LocalServiceCache.Default.TryGetValue(cacheKey, out ItemWithList itemAndList))
                return itemAndList;
            // Checked before any parallel requests are started, so a missing file costs only this
            // call.
            if (!FileExists(webUrl, Url))
                return null;
            // All the REST and CSOM calls below address the file by its server-relative URL.
            string serverRelativeFileUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(Url);

            HttpWebResponse httpResponse = null;
            // Shared by the tasks below. The two XML tasks cancel it when a response can't be
            // loaded, and the tasks check it just before they send a request.
            var cts = new CancellationTokenSource();
            try
            {

                var tasks = new List<Task>();
                // First asks the endpoint that includes checkout data and caches its answer for
                // five seconds under the "File" key. On failure it retries the plain endpoint
                // without caching, and a second failure cancels the shared token.
                var itemTask = new Task<XDocument>(() =>
                {
                    HttpWebResponse listItemFileHttpResponse = null;
                    try
                    {
                        var getListItemFileEndpointKey = LocalServiceCache.BuildCacheKey("File", serverRelativeFileUrl);
                        if (LocalServiceCache.Default.TryGetValue(getListItemFileEndpointKey, out XDocument itemXDoc))
                            return itemXDoc;
                        var listItemFileClRequest = mvWebRequest.CreateGET(SharePointRESTData.ListItemAllFieldsEndPointForFilesWithCheckout(webUrl, serverRelativeFileUrl), webUrl.TrimEnd('/'));
                        if (cts.IsCancellationRequested)
                            return null;
                        listItemFileHttpResponse = (HttpWebResponse)listItemFileClRequest.GetResponse();
                        var result = RequestHelper.LoadResponseXDocument(listItemFileHttpResponse.GetResponseStream());
                        // The five-second expiry lets repeated calls for the same file within that
                        // window reuse the XML without another request.
                        LocalServiceCache.Default.Set(getListItemFileEndpointKey, result, DateTimeOffset.UtcNow.AddSeconds(5));
                        return result;
                        
                    }
                    catch (Exception exx)
                    {
                        try
                        {
                            // Logged as an error even though the retry may still succeed.
                            Trace.WriteError("CreateItemAndListFromFilePath - Error retrieving file details for '" + serverRelativeFileUrl + "'. Trying again without checked out user. " + exx.ToString());
                            var listItemFileClRequest = mvWebRequest.CreateGET(SharePointRESTData.ListItemAllFieldsEndPointForFiles(webUrl, serverRelativeFileUrl), webUrl.TrimEnd('/'));
                            if (cts.IsCancellationRequested)
                                return null;
                            listItemFileHttpResponse = (HttpWebResponse)listItemFileClRequest.GetResponse();
                            return RequestHelper.LoadResponseXDocument(listItemFileHttpResponse.GetResponseStream());
                        }
                        catch (Exception ex)
                        {
                            Trace.WriteWarning("CreateItemAndListFromFilePath - Error retrieving file details '" + serverRelativeFileUrl + "'. This is most likely not a file. " + ex.ToString());
                            // This will happen when we trying to get the list for a folder item and unfortunately we have to cancel here because the folder XML is different
                            cts.Cancel();
                            // A null item XML makes the method return null once the tasks finish.
                            return null;
                        }
                    }
                    finally
                    {
                        // Closes whichever response was opened, on success, retry or failure.
                        listItemFileHttpResponse?.Close();
                    }
                }, cts.Token);
                tasks.Add(itemTask);

                itemTask.Start();

                // Loads the basic all-fields XML for the file, cached for five seconds under the
                // "FileItem" key; any failure cancels the shared token and yields null.
                var fileTask = new Task<XDocument>(() =>
                {
                    HttpWebResponse itemhttpResponse = null;
                    try
                    {
                        var getListItemEndpointForFileKey = LocalServiceCache.BuildCacheKey("FileItem", serverRelativeFileUrl);
                        if (LocalServiceCache.Default.TryGetValue(getListItemEndpointForFileKey, out XDocument result))
                            return result;
                        var listItemFileClRequest = mvWebRequest.CreateGET(SharePointRESTData.GetFileListItemAllFieldsBasic(webUrl, serverRelativeFileUrl), webUrl.TrimEnd('/'));
                        if (cts.IsCancellationRequested)
                            return null;
                        itemhttpResponse = (HttpWebResponse)listItemFileClRequest.GetResponse();
                        var xDoc = RequestHelper.LoadResponseXDocument(itemhttpResponse.GetResponseStream());
                        LocalServiceCache.Default.Set(getListItemEndpointForFileKey, xDoc, DateTimeOffset.UtcNow.AddSeconds(5));
                        return xDoc;
                    }
                    catch (Exception ex)
                    {
                        // This will happen when we trying to get the list for a folder item and unfortunately we have to cancel here because the folder XML is different
                        cts.Cancel();
                        return null;
                    }
                    finally
                    {
                        itemhttpResponse?.Close();
                    }
                }, cts.Token);
                tasks.Add(fileTask);

                fileTask.Start();

                // Gets the current user of the web, which is passed to SPFileItem.
                var siteInfoTask = new Task<SPLiteUser>(() =>
                {
                    HttpWebResponse webhttpRequest = null;
                    try
                    {
                        return LiteServerUtils.GetCurrentUser(webUrl);
                    }
                    finally
                    {
                        webhttpRequest?.Close();
                    }
                }, cts.Token);
                tasks.Add(siteInfoTask);

                siteInfoTask.Start();

                // Loads the file's list item through CSOM. On 365 servers it uses the path-based
                // API built from the decoded URL, which also handles names containing characters
                // such as % or #.
                var userFieldsTask = new Task<Dictionary<string, object>>(() =>
                {
                    using (miveRenClientContext clientContext = new miveRenClientContext(webUrl.TrimEnd('/'), false))
                    {
                        Microsoft.SharePoint.Client.Web clWeb = clientContext.Web;
                        ListItem clListItem;
                        if (Convert.ToBoolean(server.Is365))
                            clListItem = clWeb.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(serverRelativeFileUrl)).ListItemAllFields;
                        else
                            clListItem = clWeb.GetFileByServerRelativeUrl(serverRelativeFileUrl).ListItemAllFields;

                        clientContext.Load(clListItem);
                        if (cts.IsCancellationRequested)
                            return null;
                        clientContext.ExecuteQuery();
                        // Keeps only user-valued fields, single FieldUserValue or arrays of them,
                        // keyed by field name; all other field types are dropped.
                        return clListItem.FieldValues.Where(x => x.Value is FieldUserValue || x.Value is FieldUserValue[]).ToDictionary(x => x.Key, x => x.Value);
                    }
                }, cts.Token);
                tasks.Add(userFieldsTask);

                userFieldsTask.Start();
                // Gets the site id; it is created without the shared token, so cancellation does
                // not reach it.
                var listIdTask = new Task<Guid>(() =>
                {
                    return SharePointRESTData.GetSiteId(webUrl);
                });
                tasks.Add(listIdTask);
                listIdTask.Start();

                // Blocks until all five tasks end; an exception from any task, such as the user
                // lookup, which has no catch, surfaces here and the outer catch turns it into
                // null.
                Task.WaitAll(tasks.ToArray());
                Guid siteId = listIdTask.Result;
                SPLiteUser webResult = siteInfoTask.Result;
                XDocument itemXDocument = itemTask.Result;
                XDocument fileXDocument = fileTask.Result;
                Dictionary<string, object> userFields = userFieldsTask.Result;
                {
                    // Null means both checkout and plain item requests failed.
                    if (itemTask.Result == null)
                        return null;
                    // Overwrites the listId argument with the Id under the atom link titled
                    // ParentList; with no such link a null reference is thrown and caught, so the
                    // method returns null.
                    listId = itemTask.Result.Descendants(atom + "link").FirstOrDefault(l => l.Attribute("title") != null && l.Attribute("title").Value == "ParentList").Descendants(d + "Id").FirstOrDefault().Value;
                }

                // Starts empty and is filled by ReplaceLinkFileNameInFieldNamMappings from the
                // list and locale.
                ObservableDictionary<string, RallaVik.DMF.Types.FileItemField> cFields2013 = new ObservableDictionary<string, RallaVik.DMF.Types.FileItemField>();

                // Uses the caller's list data when given; otherwise fetches it by the list id just
                // read from the item XML.
                RallaVik.DMF.ServiceTypes.Rest.List listFromRest = listFieldData == null ? GetListFieldData(webUrl, listId) : listFieldData;
                XDocument mvList2013 = XDocument.Parse(listFromRest.SchemaXml);
                // Copies each Field's Name into a new internalname attribute, e.g. Name="Title"
                // adds internalname="Title", so the list built below from this XML carries it.
                foreach (XElement el in from el in mvList2013.Descendants("Field") where el != null select el)
                {
                    XAttribute FQP = new XAttribute("internalname", el.Attributes("Name").FirstOrDefault().Value);
                    el.Add(FQP);
                }
                int listLCID = 0;

                // The locale comes from the web's regional settings, using the server registered
                // for the web URL's authority.
                listLCID = LiteServerUtils.GetRegionalSettingsData(webUrl, ServerCollection.Current[DMFUtilities.DMFStringProcessing.GetPathAuthority(webUrl)]).LocaleId;
                var miveRenListCSOM = SharePointRESTData.GetListArtifactFromRestList(listFromRest, siteId);

                ReplaceLinkFileNameInFieldNamMappings(cFields2013, listFromRest, listLCID, miveRenListCSOM);
                // Combines the item XML, file XML, field mappings, current user and user fields
                // into one file item.
                SPFileItem spItem = new SPFileItem(miveRenListCSOM, itemXDocument, fileXDocument, cFields2013, webResult, userFields);
                // The caller's URL replaces the one parsed from the XML, both on the property and,
                // when present, in the field of the same name.
                spItem.EncodedAbsUrl = Url;
                if (spItem.Fields.ContainsKey("EncodedAbsUrl"))
                    spItem.Fields["EncodedAbsUrl"].Value = Url;
                // RootServerURL and WebAppURL are both set to the server's original path string.
                spItem.RootServerURL = server.path.OriginalString;
                if (spItem.Fields.ContainsKey("RootServerURL"))
                    spItem.Fields["RootServerURL"].Value = server.path.OriginalString;
                spItem.WebAppURL = server.path.OriginalString;
                RallaVik.SharePoint.Types.miveRenList basicList = new RallaVik.SharePoint.Types.miveRenList(mvList2013.ToString(), spItem.ContainerPath, listLCID);
                var result = new ItemWithList(spItem, basicList, listFromRest);
                // Cached under the same key checked at the start, for five seconds.
                LocalServiceCache.Default.Set(cacheKey, result, DateTimeOffset.UtcNow.AddSeconds(5));
                return result;
            }
            catch (Exception ex)
            {
                // Any failure, including a cancelled task, ends as null without a trace entry.
                return null;
            }
            finally
            {
                // The response is closed if one was opened.
                httpResponse?.Close();
            }
        }
    }
}
