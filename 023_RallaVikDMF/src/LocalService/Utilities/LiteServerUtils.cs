/*
 * Wraps SharePoint client-object-model, REST and search calls: it resolves web URLs, checks files
 * out and in, reads term sets and an item's taxonomy terms, lists and creates document libraries,
 * and counts site collections. Most public methods open their own client context from a URL, batch
 * their loads into as few ExecuteQuery round trips as they can, and turn failures into status
 * strings, null or empty results instead of throwing. GetWebUrlFromUrl resolves web URLs for the
 * others, caching each lookup in LocalServiceCache under both an exact and a lowercased key.
 * CheckIn relies on CheckInFile to lower the requested check-in type to what the item and list
 * allow.
 */
using UrlUtility = DMFUtilities.UrlUtility;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Runtime.Caching;
using System.Security.Cryptography;
using System.Web;
using System.Xml;
using Hangfire;
using Hangfire.Common;
using log4net;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Utilities;
using RallaVik.SharePoint.WebServices.Core;
using Microsoft.SharePoint.Client;
using File = Microsoft.SharePoint.Client.File;
using TaxonomyField = Microsoft.SharePoint.Client.Taxonomy.TaxonomyField;
using TaxonomySession = Microsoft.SharePoint.Client.Taxonomy.TaxonomySession;
using User = Microsoft.SharePoint.Client.User;

namespace RallaVik.DMF.LocalService.Utilities
{
    public partial class LiteServerUtils
    {
        private const int MaxCsomBatchSize = 250;

        public static string GetServerRelativeURLForLiteServer(string webUrl, string url)
        {
            // The match is a case-insensitive Contains, but the rewrite drops the first
            // webUrl.Length characters, so the result is right only when webUrl is a prefix of
            // url.
            if (url.ToLowerInvariant().Contains(webUrl.ToLowerInvariant()) && url.Length > webUrl.Length)
            {
                url = url.Remove(0, webUrl.Length);
                url = webUrl + url;
            }
            else
            {
                if (url.ToLowerInvariant().Equals(webUrl.ToLowerInvariant()))
                {
                    url = webUrl;
                }
            }

            return UrlUtility.GetServerRelativeUrlFromUrl(url);
        }
        
        /// <summary>
        /// Checks out the file behind a list item and returns "Check-out status: &lt;type&gt;" when
        /// the file is now, or already was, checked out to the current user. It returns an empty
        /// string when the file is checked out to someone else or the check-out call throws. Any
        /// other failure, such as a malformed list id, a missing item or a connection error, gives
        /// "Item does not exist.".
        /// </summary>
        public static string CheckOut(string fullSitePath, string listid, int itemid)
        {
            var strStatus = string.Empty;
            try
            {
                using (var context =
                       new miveRenClientContext(GetWebUrlFromUrl(fullSitePath), false))
                {
                    var rootWeb = context.Web;

                    var list = rootWeb.Lists.GetById(new Guid(listid));
                    context.Load(list);
                    var item = list.GetItemById(itemid);
                    context.Load(item);

                    var file = item.File;
                    // The current user's e-mail and the file's check-out owner are loaded in the
                    // same round trip, so the ownership test below needs no further query.
                    context.Load(rootWeb, w => w.CurrentUser, w => w.CurrentUser.Email);
                    context.Load(file, f => f.CheckOutType, f => f.CheckedOutByUser, f => f.CheckedOutByUser.Email);
                    context.ExecuteQuery();


                    if (file.CheckOutType == CheckOutType.None)
                    {
                        try
                        {
                            file.CheckOut();
                            // The file is reloaded after CheckOut so that the returned status
                            // reflects the server's state, not the state read before the
                            // check-out.
                            context.Load(file, f => f.CheckOutType, f => f.CheckedOutByUser,
                                f => f.CheckedOutByUser.Email);
                            context.ExecuteQuery();

                            strStatus = "Check-out status: " + file.CheckOutType;
                        }
                        catch (Exception)
                        {
                            strStatus = ""; // Try to silently Recover from Checkout failure
                        }
                    }
                    else
                    {
                        // Ownership is decided by an exact, case-sensitive comparison of e-mail
                        // addresses. A file checked out by another user leaves strStatus empty.
                        if (file.CheckedOutByUser.Email == rootWeb.CurrentUser.Email)
                        {
                            strStatus = "Check-out status: " + file.CheckOutType;
                        }
                    }

                    return strStatus;
                }
            }
            catch (Exception)
            {
                strStatus = "Item does not exist.";
            }

            return strStatus;
        }

        /// <summary>
        /// Checks in a specific file.
        /// </summary>
        public static void CheckInFile(ClientContext context, List list, ListItem item, File file, CheckinType checkInType,
            string comments, Guid requestId)
        {
            // The check-in type is lowered step by step: Overwrite becomes Minor when the user
            // lacks DeleteVersions or the file's MinorVersion is 1, and Minor becomes Major when
            // the list has minor versions off. Because the list test comes last, an Overwrite that
            // was lowered to Minor ends as Major on a list without minor versions.
            // list.EnableMinorVersions is not loaded here, so the caller must load it first. The
            // CheckIn is only queued, so the caller's next ExecuteQuery sends it.
            if (comments == null)
            {
                comments = String.Empty;
            }

            // Version numbers and permissions are loaded only if the caller has not loaded them
            // already, and both loads share a single ExecuteQuery.
            var monitorLoad = false;
            if (!file.IsObjectPropertyInstantiated("MinorVersion"))
            {
                context.Load(file, f => f.MinorVersion, f => f.MajorVersion);
                monitorLoad = true;
            }

            if (!item.IsObjectPropertyInstantiated("EffectiveBasePermissions"))
            {
                context.Load(item, i => i.EffectiveBasePermissions, i => i.Id);
                monitorLoad = true;
            }

            if (monitorLoad) context.ExecuteQuery();

            if (item.EffectiveBasePermissions.Has(PermissionKind.DeleteVersions) == false)
            {
                if (checkInType == CheckinType.OverwriteCheckIn) checkInType = CheckinType.MinorCheckIn;
            }

            if (file.MinorVersion == 1)
            {
                if (checkInType == CheckinType.OverwriteCheckIn) checkInType = CheckinType.MinorCheckIn;
            }

            if (!list.EnableMinorVersions)
            {
                if (checkInType == CheckinType.MinorCheckIn) checkInType = CheckinType.MajorCheckIn;
            }

            DMFUtilities.Trace.WriteInformation($"Checking-In File with Check-in Type \"{checkInType:F}\" RequestId:{requestId}");
            file.CheckIn(comments, checkInType);
        }

        /// <summary>
        /// Tries to check-out a file. 
        /// </summary>
        /// <returns>False indicates that the file is already checked out or checkout failed.</returns>
        internal static bool TryCheckOutFile(ClientContext context, List list, File file, Guid requestId)
        {
            // Returns true only when this call performed the check-out. It returns false when the
            // file is already checked out (by this user or another), when the list has neither
            // forced check-out nor versioning, or when CheckOut throws.
            DMFUtilities.Trace.WriteInformation($"Retrieving File checkout status RequestId:{requestId}");
            var currentUser = context.Web.CurrentUser;
            context.Load(currentUser, u => u.LoginName);
            context.Load(list, l => l.EnableVersioning, l => l.EnableMinorVersions, l => l.ForceCheckout);
            context.Load(file, f => f.CheckOutType, f => f.CheckedOutByUser, f => (f.CheckedOutByUser.LoginName));
            context.ExecuteQuery();

            if (file.CheckOutType != CheckOutType.None)
            {
                // Login names are compared case-insensitively. Both branches still return false,
                // so the caller can tell "already mine" apart from "checked out by me now" only
                // through the log.
                if (string.Equals(currentUser.LoginName, file.CheckedOutByUser.LoginName,
                        StringComparison.InvariantCultureIgnoreCase))
                {
                    DMFUtilities.Trace.WriteInformation(
                        $"File checkout not required, file is already checked-out by current user. RequestId:{requestId}");
                }
                else
                {
                    DMFUtilities.Trace.WriteWarning(
                        $"File is already checked-out by another user! Cannot checkout file. RequestId:{requestId}");
                }

                return false;
            }

            bool checkedOut;
            // Check-out is attempted only on lists that force it or keep versions. On other lists
            // the method returns false straight away, without touching the file.
            if (list.ForceCheckout || list.EnableVersioning)
            {
                try
                {
                    DMFUtilities.Trace.WriteInformation($"Checking-Out file RequestId:{requestId}");
                    file.CheckOut();
                    context.ExecuteQuery();
                    checkedOut = true;
                }
                catch (Exception ex)
                {
                    DMFUtilities.Trace.WriteWarning($"Checking-Out file failed. Exception: {ex}. RequestId:{requestId}");
                    checkedOut = false;
                }
            }
            else
            {
                DMFUtilities.Trace.WriteInformation($"File checkout not required RequestId:{requestId}");
                return false;
            }

            return checkedOut;
        }

        /// <summary>
        /// Checks in the file behind a list item as an Overwrite check-in. CheckInFile may lower
        /// this to a minor or major check-in. The result strings follow CheckOut: a status string
        /// on success, an empty string when check-in fails, and "Item does not exist." when the
        /// item cannot be loaded.
        /// </summary>
        public static string CheckIn(string fullSitePath, string listId, int itemId)
        {
            string strStatus;
            try
            {
                using (var context =
                       new miveRenClientContext(GetWebUrlFromUrl(fullSitePath), false))
                {

                    var rootWeb = context.Web;

                    var list = rootWeb.Lists.GetById(new Guid(listId));
                    var item = list.GetItemById(itemId);
                    var file = item.File;

                    var currentUser = rootWeb.CurrentUser;

                    // EnableMinorVersions and EffectiveBasePermissions are loaded here because
                    // CheckInFile reads them. MinorVersion is not loaded here, so CheckInFile
                    // makes one more round trip to fetch it.
                    context.Load(list, l => l.EnableMinorVersions);
                    context.Load(item, i => i.EffectiveBasePermissions);
                    context.Load(file, f => f.CheckOutType, f => f.CheckedOutByUser, f=>f.CheckedOutByUser.LoginName, f=> f.Versions);

                    context.Load(currentUser, u=> u.LoginName);

                    context.ExecuteQuery();

                    try
                    {
                        CheckInFile(context, list, item, item.File, CheckinType.OverwriteCheckIn, string.Empty,
                            Guid.NewGuid());

                        // This ExecuteQuery also sends the CheckIn that CheckInFile queued, so a
                        // rejected check-in surfaces here and yields an empty status.
                        context.Load(file, f => f.CheckOutType, f => f.CheckedOutByUser,
                            f => f.CheckedOutByUser.Email);
                        context.ExecuteQuery();

                        strStatus = "Check-out status: " + file.CheckOutType;
         
                    }
                    catch (Exception)
                    {
                        strStatus = "";  // Try to silently Recover from Checkin failure
                    }

                    return strStatus;
                }
            }
            catch (Exception)
            {
                strStatus = "Item does not exist.";
            }

            return strStatus;
        }

        /// <summary>
        /// Returns webUrl from a provided url.
        /// </summary>
        /// <param name="url">The Url that we want to retrieve the webUrl from.</param>
        /// <returns>The webUrl.</returns>
        public static string GetWebUrlFromUrl(string url)
        {
            // Null or empty input is returned as-is, with no cache or service lookup.
            if (string.IsNullOrEmpty(url))
                return url;

            url = url.TrimEnd('/');
            string cacheKeyWebUrl = LocalServiceCache.BuildCacheKey("WebUrl", url);
            // Cached empty values count as misses. A failed lookup, which caches an empty string,
            // is therefore retried on the next call instead of being served from the cache.
            if (LocalServiceCache.Default.TryGetValue(cacheKeyWebUrl, out string webUrlShorter) && !string.IsNullOrEmpty(webUrlShorter))
            {
                //cache hit!
                return webUrlShorter.TrimEnd('/');
            }
            //test for fallback on site real url and not in request format.
            var lowerKeyWebUrl = LocalServiceCache.BuildCacheKey("WebUrl", url.ToLowerInvariant());
            // A URL whose casing differs from the one that was cached is found through its
            // lowercased key. The hit is then copied to the exact key, so the next call with this
            // casing hits on the first lookup.
            if (LocalServiceCache.Default.TryGetValue(lowerKeyWebUrl, out string webUrlFallbackShorter) && !string.IsNullOrEmpty(webUrlFallbackShorter))
            {
                //set cache for shorter/lower key the same as the alternative, then return.
                LocalServiceCache.Default.Set(cacheKeyWebUrl, webUrlFallbackShorter);
                return webUrlFallbackShorter.TrimEnd('/');
            }

            //retrieve webUrl from webservices
            webUrlShorter = GetWebUrlFromWebService(url).TrimEnd('/');
            // The result is stored under both the exact and the lowercased key, even when it is
            // empty.
            LocalServiceCache.Default.Set(cacheKeyWebUrl, webUrlShorter);
            //cache the lower cache key, incase real url is different in casing but same url.
            LocalServiceCache.Default.Set(lowerKeyWebUrl, webUrlShorter);// don't expire, entries should be manually cleaned up if EP path changes.
            return webUrlShorter;
        }

        /// <summary>
        /// Asks the web service which web contains url, then confirms that web through the REST
        /// endpoint. The Url the endpoint returns is cached for both url and itself, and the web's
        /// permission mask is cached too. Every failure path logs an error and returns an empty
        /// string. The two failure paths that return early also write a "WebUrlError" cache entry
        /// for url that names the step that failed.
        /// </summary>
        private static string GetWebUrlFromWebService(string url)
        {
            Guid requestId = Guid.NewGuid();
            try
            {
                // When no server part can be taken from url, the full url is used as the web
                // service address.
                string serverUrl = UrlUtility.GetServerUrlFromUrl(url);
                if(string.IsNullOrWhiteSpace(serverUrl))
                    serverUrl = url;
                var service = new RallaVik.SharePoint.WebServices.DMF.WebsService(serverUrl);
                string webUrl = service.WebUrlFromPageUrl(url);
                if (webUrl == null || String.IsNullOrWhiteSpace(webUrl))
                {
                    DMFUtilities.Trace.WriteError($"Web service returned an empty value for webUrl from URL \"{url}\". RequestId:{requestId}.");
                    LocalServiceCache.Default.Set(LocalServiceCache.BuildCacheKey("WebUrlError", url), $"WebServices.WebsService Failed");
                    return string.Empty;
                }
                // Trim removes slashes at both ends, so the cache key built below differs from
                // keys built by GetWebUrlFromUrl, which trims only the end.
                webUrl = webUrl.Trim('/');
                //check cache for webUrl, if we get one that way don't bother with cache set for url->weburl fallback.
                string cacheKeyWebUrl = LocalServiceCache.BuildCacheKey("WebUrl", webUrl);
                // A web URL that is already cached is returned without the REST call. In that case
                // this method writes no cache entry for url, and GetWebUrlFromUrl writes it
                // instead.
                if (LocalServiceCache.Default.TryGetValue(cacheKeyWebUrl, out string webUrlFirstTried) && !string.IsNullOrEmpty(webUrlFirstTried))
                {
                    //cache hit!
                    return webUrlFirstTried;
                }

                // Further Checks if Web Service returns Web URL 
                var jsonWebRequestData = RequestHelper.GetJsonRequestData<RallaVik.DMF.ServiceTypes.Rest.Web>(webUrl + "/_api/web?$select=Url,EffectiveBasePermissions", webUrl, false, requestId);
                if (String.IsNullOrEmpty(jsonWebRequestData.Url))
                {
                    DMFUtilities.Trace.WriteError($"Web service returned an empty value for webUrl from URL \"{webUrl}\". RequestId:{requestId}. Cannot retrieve Web Url for \"{url}\"");
                    LocalServiceCache.Default.Set(LocalServiceCache.BuildCacheKey("WebUrlError", url), $"/_api/web Failed");
                    return string.Empty;
                }

                //setup caching for the web permissions
                ulong iEffectiveBasePermissions = (ulong)ServiceUtils.GetPermissionsFromMask(jsonWebRequestData.EffectiveBasePermissions.High, jsonWebRequestData.EffectiveBasePermissions.Low);
                string effectiveBasePermissionsCacheKey = LocalServiceCache.BuildCacheKey("WebEffectiveBasePermissionsRaw", jsonWebRequestData.Url);
                LocalServiceCache.Default.Set(effectiveBasePermissionsCacheKey, iEffectiveBasePermissions);

                //setup caching for web url for request url and webservice returned url
                string shortCacheKeyWebUrl = LocalServiceCache.BuildCacheKey("WebUrl", url);
                string requestCacheKeyWebUrl = LocalServiceCache.BuildCacheKey("WebUrl", jsonWebRequestData.Url);

                LocalServiceCache.Default.Set(shortCacheKeyWebUrl, jsonWebRequestData.Url);
                LocalServiceCache.Default.Set(requestCacheKeyWebUrl, jsonWebRequestData.Url);

                return jsonWebRequestData.Url;
            }
            catch (Exception webEx)
            {
                DMFUtilities.Trace.WriteError(
                    $"An Exception occurred when trying to get webUrl from URL \"{url}\". RequestId:{requestId} Exception Message:{webEx.Message}");
                return String.Empty;
            }
        }

        /// <summary>
        /// Reads the field's SchemaXml and takes the text of the Value element whose sibling Name
        /// is TermSetId, and likewise for SspId. It then passes both as Guids to the Guid-based
        /// overload. If either property is absent, its id stays empty and new Guid throws, so the
        /// method returns null. Any other failure, including an unknown list or field, also returns
        /// null.
        /// </summary>
        public static TaxonomyTermSet GetTermSetObject(string sWebURL, string sListName, string sFieldName)
        {
            try
            {
                using (var context =
                       new miveRenClientContext(sWebURL, false))
                {
                    var rootWeb = context.Web;
                    var list = rootWeb.Lists.GetByTitle(sListName);
                    context.Load(rootWeb);
                    context.Load(list);

                    var field = list.Fields.GetByInternalNameOrTitle(sFieldName);
                    context.Load(field, f => f.SchemaXml);
                    context.ExecuteQuery();

                    var schemaXml = field.SchemaXml;
                    var xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml(schemaXml);

                    var termSetId = string.Empty;
                    var sspId = string.Empty;
                    var termSetNode = xmlDoc.SelectSingleNode("//Property/Value[../Name = 'TermSetId']");
                    if (termSetNode != null)
                    {
                        termSetId = termSetNode.InnerText;
                    }

                    var anchorNode = xmlDoc.SelectSingleNode("//Property/Value[../Name = 'AnchorId']");
                    if (anchorNode != null)
                    {
                        _ = anchorNode.InnerText;
                    }

                    var sspIdNode = xmlDoc.SelectSingleNode("//Property/Value[../Name = 'SspId']");
                    if (sspIdNode != null)
                    {
                        sspId = sspIdNode.InnerText;
                    }

                    return GetTermSetObject(sWebURL, new Guid(termSetId), new Guid(sspId));
                }
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Returns a doclibtemplates element that holds one item element per template name, sorted
        /// by name. Only templates that are document libraries, are not hidden and have a type kind
        /// below 200 are included. With no matches the root comes back empty, and any exception
        /// gives null.
        /// </summary>
        public static XmlElement GetValidDocLibTemplates(string webUrl)
        {
            try
            {
                var newDoc = new XmlDocument();
                var nodeRoot = newDoc.CreateNode(XmlNodeType.Element, "doclibtemplates", "");
                newDoc.AppendChild(nodeRoot);

                using (var context =
                       new miveRenClientContext(webUrl, false))
                {
                    foreach (var ListTemplate in from listTemplate in GetListTemplates(context)
                                                 where listTemplate.BaseType == BaseType.DocumentLibrary && !listTemplate.Hidden && listTemplate.ListTemplateTypeKind < 200
                                                 orderby listTemplate.Name ascending
                                                 select listTemplate)
                    {
                        var itemNode = newDoc.CreateNode(XmlNodeType.Element, "item", "");
                        itemNode.InnerText = ListTemplate.Name;
                        nodeRoot.AppendChild(itemNode);
                    }

                    return newDoc.DocumentElement;
                }
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Has three outcomes: the new library's Id as a string on success; "NOT SUCCESSFUL" when
        /// no template matches or list creation fails; and null when the context or the template
        /// lookup itself throws. The template name must match exactly, including case.
        /// </summary>
        public static string DMFCustomAddDocLib(string webUrl, string docLibName, string docLibDescription,
            string templateName, bool addToQuickLaunch)
        {
            try
            {
                using (var context =
                       new miveRenClientContext(webUrl, false))
                {
                    var myTemplate = GetListTemplates(context)
                        .FirstOrDefault(t => t.Name.Equals(templateName));

                    if (myTemplate == null)
                    {
                        DMFUtilities.Trace.WriteError(
                            ("Error in " + MethodBase.GetCurrentMethod().Name +
                             ". Failed to find list template with name '" + templateName + "' in site '" +
                             webUrl + "'."));
                        return "NOT SUCCESSFUL";
                    }

                    try
                    {
                        ListCreationInformation creationInformation = new ListCreationInformation();
                        creationInformation.Title = docLibName;
                        creationInformation.Description = docLibDescription;
                        creationInformation.TemplateFeatureId = new Guid(myTemplate.FeatureId.ToString());
                        creationInformation.TemplateType = myTemplate.ListTemplateTypeKind;

                        creationInformation.QuickLaunchOption = addToQuickLaunch ? QuickLaunchOptions.On : QuickLaunchOptions.Off;

                        // Adding the list, enabling content types and loading its Id are all sent
                        // in the one ExecuteQuery below, so a failure at any of these steps
                        // reports "NOT SUCCESSFUL".
                        var myList = context.Web.Lists.Add(creationInformation);
                        myList.ContentTypesEnabled = true;
                        myList.Update();

                        context.Load(myList, s => s.Id);
                        context.ExecuteQuery();

                        DMFUtilities.Trace.WriteInformation("New DocLib Created -> NAME: " + docLibName + " DESC: " +
                                                            docLibDescription + " TEMPLATE: " + templateName + " " +
                                                            MethodInfo.GetCurrentMethod().Name);
                        return myList.Id.ToString();
                    }
                    catch (Exception ex)
                    {
                        DMFUtilities.Trace.WriteError($"Failed to create list using list template '{templateName}' in site '{webUrl}'. {ex}");
                        return "NOT SUCCESSFUL";
                    }
                }
            }
            catch (Exception)
            {
                return null;
            }
        }

        public static XmlElement SiteTreeQuery(string webUrl, string query, string includeDocLibs)
        {
            return null;
        }

        public static XmlElement SiteTreeQueryWithUniqueLibs(string webUrl, string query, string includeDocLibs)
        {
            return null;
        }

        /// <summary>
        /// Retrieves Taxonomy Terms for a provided List Item Id and Taxonomy internal name
        /// </summary>
        public static List<TaxonomyTerm> GetLiteTermsForItem(string webUrl, string listId, int itemId, string fieldInternalName)
        {
            // Any failure, and any item without a value in the field, yields an empty list rather
            // than null.
            var terms = new List<TaxonomyTerm>();

            try
            {

                //CAML Encode Required, fields that start with "_" have their field name prefixed with "OData_" in CAML
                string fieldPropertyName = fieldInternalName.StartsWith("_", StringComparison.OrdinalIgnoreCase)
                    ? "OData_" + fieldInternalName
                    : fieldInternalName;

                //prepare CAML Query for get items request, without first doing a GetListItem request
                string camlFields = "<ViewFields><FieldRef Name=\"Title\"/><FieldRef Name=\"" + fieldInternalName + "\"/></ViewFields>";
                string camlOrderBy = "<OrderBy><FieldRef Name=\"ID\" Ascending=\"True\" /></OrderBy>";
                // The View uses Scope RecursiveAll, so an item inside a folder is still matched by
                // its ID.
                string camlQuery = "<Query><Where><Eq><FieldRef Name=\"ID\"/><Value Type=\"Counter\">" + itemId.ToString() + "</Value></Eq></Where></Query>";

                //NOTE: have to use the GetItems with more complex payload for NOT metadata only fields, we need both, metadata (for TermMappings) and Title for TermLabel
                var getListItemsWithQuery = RequestHelper.GetJsonPostRequestData<RallaVik.DMF.ServiceTypes.Rest.ListItems>(webUrl + "/_api/Web/Lists(guid'" + listId + "')/GetItems(query=@v1)?$select=Id," + fieldPropertyName +
                                    "&@v1={'ViewXml':'<View Scope=\"RecursiveAll\">" + camlFields + camlOrderBy + camlQuery + "</View>'}", webUrl, "");

                if (getListItemsWithQuery != null && getListItemsWithQuery.results.Count > 0)
                {
                    IList<RallaVik.DMF.ServiceTypes.Rest.TaxonomyKeyWord> taxonomyValue;
                    // Only the first result is read, since the ID filter matches at most one item.
                    // A value that cannot be read as a keyword collection leaves the list empty.
                    if (getListItemsWithQuery.results[0].TryGetCollectionValues(fieldPropertyName, out taxonomyValue))
                    {
                        foreach (var taxon in taxonomyValue)
                        {
                            // Each term keeps its label, term id and WssId. The third argument is
                            // always an empty string.
                            terms.Add(new TaxonomyTerm(taxon.Label, new Guid(taxon.TermGuid), "", taxon.WssId));
                        }
                    }
                }

                return terms;
            }
            catch (Exception exc)
            {
                DMFUtilities.Trace.WriteError($"An Exception occurred attempting to load existing Taxonomy Field Values. FieldName:{fieldInternalName} Exception Message:{exc.Message}");
                return new List<TaxonomyTerm>();
            }
        }

        public static string GetSiteCollectionsCount(string webUrl)
        {
            try
            {
                //Get a search result for total rows should return total count of site collections in the farm/search scope
                var webCountSearchQueryService = new LocalService.Service.SearchRequestUrl(webUrl)
                    { AllowCustomResultSources = true, RowLimit = 1, SelectProperties = "WebTemplate"};
                var getWebCountResult = RequestHelper.GetJsonRequestData<RallaVik.DMF.ServiceTypes.Rest.Search.SearchResults>(webCountSearchQueryService.ToString(), webUrl);

                return Convert.ToString(getWebCountResult.query.PrimaryQueryResult.RelevantResults.TotalRows);
            }
            catch (Exception qe)
            {
                DMFUtilities.Trace.WriteError($"There was an exception attempting to retrieve Site collection count Exception Message:{qe.Message}");
                // Failure returns "0", which callers cannot tell apart from a query that found no
                // rows.
                return "0";
            }
        }
    }
}
