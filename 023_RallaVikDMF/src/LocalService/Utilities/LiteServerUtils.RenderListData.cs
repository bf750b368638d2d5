/*
 * Fetches list view data from SharePoint's RenderListData REST endpoint, collects the identifiers
 * of a file, and opens items through WebDAV UNC paths. GetRenderListData first runs the query
 * string and view XML through SanitizeQueryStringAndViewXmlForRenderListData, trims parameters for
 * some build types, posts the view XML, and then rewrites the returned paging link.
 * GetDriveIdAndItemIdAsync runs two SharePoint REST calls and one Graph call at the same time and
 * merges their results into one tuple. UncHelper turns an HTTP item URL into a UNC path, copies
 * the service's auth cookies into the WinINet cookie store, and then hands the path to the shell
 * to open.
 */
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Management;
using System.Net.Http;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Linq;
using DMFUtilities;
using RallaVik.DMF;
using RallaVik.DMF.LocalService.Service;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.ServiceTypes.Rest.Rldas;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.SharePoint.WebServices.DMF;
using Microsoft.SharePoint.Client;
using Folder = RallaVik.DMF.SharePointArtifacts.miveRenFolder;
using Identity = RallaVik.DMF.ServiceTypes.OneDrive.Identity;
using KeyValue = RallaVik.DMF.ServiceTypes.Rest.KeyValue;
using List = RallaVik.DMF.ServiceTypes.Rest.List;
using Site = RallaVik.DMF.ServiceTypes.Rest.Site;
using Trace = DMFUtilities.Trace;

namespace RallaVik.DMF.LocalService.Utilities
{
    public partial class LiteServerUtils
    {
        /// <summary>
        /// XML namespaces for Atom feeds and for OData data service properties, used to build
        /// qualified XNames.
        /// </summary>
        private static readonly XNamespace atom = "http://www.w3.org/2005/Atom";
        private static readonly XNamespace d = "http://schemas.microsoft.com/ado/2007/08/dataservices";

        /// <summary>
        /// Returns the ListData part of the RenderListData response; its NextHref is rewritten as a
        /// relative query string without the View parameter.
        /// </summary>
        private static ListData GetRenderListData(string webUrl, string listServerRelativeUrl, string viewXml, string folderServerRelativeUrl, string queryString, Guid requestId)
        {
            (queryString, viewXml) = SanitizeQueryStringAndViewXmlForRenderListData(folderServerRelativeUrl, queryString, viewXml);

            // On builds reported as none or 2013, a query that has both FilterField1 and
            // FilterField2 loses its whole drill-down filter set, and any GroupString is removed
            // before the request is sent.
            if (DMFUtilities.ServerUtils.IsBuildTypeNoneOr2013(webUrl))
            {
                if (queryString.Contains("FilterField1=") && queryString.Contains("FilterField2="))
                {
                    queryString = ViewQueryHelper.RemoveQueryStringParameters(queryString,
                        new List<string> { "DrillDown", "FilterField1", "FilterValue1", "FilterField2", "FilterValue2" });
                }

                if (queryString.Contains("GroupString="))
                {
                    queryString = ViewQueryHelper.RemoveQueryStringParameter(queryString, "GroupString");
                }
            }

            // The POST body carries only the view XML; the cleaned query string goes into the
            // endpoint URL instead.
            var postBody = RenderListDataPostBody.AsString(viewXml);

            var listData = RequestHelper.GetJsonPostRequestData<RenderListDataResults>(
                    SharePointRESTData.GetRenderListDataEndpoint(webUrl, listServerRelativeUrl, queryString), webUrl, postBody, requestId: requestId)
                .ListData;

            if (!string.IsNullOrWhiteSpace(listData.NextHref))
            {
                // For example, "?Paged=TRUE&View=abc&p_ID=10" splits into three parts; only
                // "View=abc" is dropped, so the builder holds "&?Paged=TRUE&p_ID=10" before it is
                // normalized and prefixed with "?".
                string[] parts = listData.NextHref.Split(new[] { "&" }, StringSplitOptions.RemoveEmptyEntries);
                StringBuilder sb = new StringBuilder();
                foreach(string part in parts)
                {
                    if (!part.StartsWith("View="))
                    {
                        sb.Append("&" + part);
                    }   
                }
                listData.NextHref = "?" + ViewQueryHelper.NormalizeQueryStringParameters(sb.ToString());
            }

            return listData;
        }

        /// <summary>
        /// Normalizes the query string behind a leading "&amp;" so that parameters can be matched
        /// as "&amp;Name=", and makes sure it carries a RootFolder parameter for the given folder.
        /// </summary>
        private static (string queryString, string viewXml) SanitizeQueryStringAndViewXmlForRenderListData(string folderServerRelativeUrl, string queryString, string viewXml)
        {
            queryString = "&" + ViewQueryHelper.NormalizeQueryStringParameters(queryString);
            queryString = ViewQueryHelper.EnsureRootFolderQueryStringParameter(queryString, folderServerRelativeUrl);

            // For a group render request, the GroupBy element is cut out of the view XML. For
            // example, "<Query><GroupBy Collapse='TRUE'><FieldRef
            // Name='A'/></GroupBy><OrderBy/></Query>" splits into three parts, and joining the
            // first and last gives "<Query><OrderBy/></Query>".
            if (queryString.Contains("&IsGroupRender=TRUE") && viewXml.Contains("</GroupBy>"))
            {
                string[] parts = viewXml.Split(new[] { "<GroupBy ", "</GroupBy>" }, StringSplitOptions.None);

                // With two GroupBy elements, or a "<GroupBy>" tag that has no attributes, the
                // split does not give exactly three parts, so the view XML is kept unchanged.
                if (parts.Length == 3)
                {
                    viewXml = parts[0] + parts[2];
                }
                queryString = ViewQueryHelper.RemoveQueryStringParameter(queryString, "InplaceSearchQuery");
            }

            // InplaceSearchQuery is removed on every path, whether or not this is a group render.
            queryString = ViewQueryHelper.RemoveQueryStringParameter(queryString, "InplaceSearchQuery");

            return (queryString, viewXml);
        }

        /// <summary>
        /// On any missing piece it returns Guid.Empty for every ID and empty strings. The last two
        /// slots are filled from the Graph user profile: userPrincipalName goes to driveId and id
        /// goes to driveItemId.
        /// </summary>
        private async Task<(Guid siteId, Guid webId, Guid libId, Guid itemUniqueId, string driveId, string driveItemId)>
                                                                            GetDriveIdAndItemIdAsync(string webUrl, string serverRelativeFileUrl)
        {
            // The $expand and $select options limit the response to the IDs of the item, its
            // parent list and that list's web.
            var requestUrl = SharePointRESTData.GetFileListItemWithQueryStringParameter(webUrl, serverRelativeFileUrl,
                            $"&$expand=ParentList,ParentList/ParentWeb&$select=Id,UniqueId,ParentList,ParentList/Id,ParentList/ParentWeb,ParentList/ParentWeb/Id");

            // The synchronous REST helpers run on the thread pool, so both SharePoint requests
            // overlap with the Graph request started below.
            var listItemTask = Task.Run(() => RequestHelper.GetJsonRequestData<ListItemRootObject>(requestUrl, webUrl));
            var siteTask = Task.Run(() => RequestHelper.GetJsonRequestData<Site>(webUrl + "/_api/site?$select=Id", webUrl));

            string serverUrl = UrlUtility.GetServerUrlFromUrl(webUrl);
            var meTask = GraphApiClient.GetMeAsync(serverUrl, "id,userPrincipalName");

            var site = await siteTask;
            var listItem = await listItemTask;
            var me = await meTask;

            // If the site, the list item's parent web or the Graph user is missing, the result is
            // empty; the warning names the file URL even when the site or user lookup is what
            // failed.
            if (site == null || listItem?.ParentList?.ParentWeb == null || me == null)
            {
                Trace.WriteWarning("Could not retrieve ListItem for file url:" + serverRelativeFileUrl);
                return (Guid.Empty, Guid.Empty, Guid.Empty, Guid.Empty, string.Empty, string.Empty);
            }

            var siteId = site.Id;
            var webId = listItem.ParentList.ParentWeb.Id;
            var libId = listItem.ParentList.Id;
            var itemUniqueId = listItem.UniqueId;

            var itemId = me.id;
            var driveId = me.userPrincipalName;

            return (siteId, webId, libId, itemUniqueId, driveId, itemId);
        }
    }

    internal static class UncHelper
    {
        /// <summary>
        /// WinINet flag that lets InternetSetCookieEx store a cookie marked HttpOnly.
        /// </summary>
        private const int INTERNET_COOKIE_HTTPONLY = 0x00002000;
        /// <summary>
        /// Cookie "expires" date pattern; the escaped G, M and T are literal characters, so the
        /// value must be formatted from UTC time.
        /// </summary>
        const string CookieExpiryFormat = @"ddd, dd-MMM-yyyy HH:mm:ss \G\M\T";

        [DllImport("wininet.dll", EntryPoint = "InternetSetCookieEx", SetLastError = true, CharSet = CharSet.Auto)]
        static extern bool InternetSetCookieEx(string lpszUrlName, string lpszCookieName,
                                                string lpszCookieData, uint dwFlags, IntPtr dwReserved);

        /// <summary>
        /// Returns false for a relative or invalid URL, when no cookies are available, or on any
        /// exception.
        /// </summary>
        public static bool TrySetAuthCookies(string itemUrl)
        {
            try
            {
                if (!Uri.TryCreate(itemUrl, UriKind.Absolute, out var uri))
                {
                    return false;
                }

                if (!LocalDMFService.TryGetAuthCookies(uri, out var cookies))
                {
                    return false;
                }

                if (cookies == null)
                {
                    return false;
                }

                string urlname = uri.GetComponents(UriComponents.SchemeAndServer, UriFormat.SafeUnescaped);

                foreach (var cookie in cookies)
                {
                    // Each cookie string keeps its own name=value, because the cookie name
                    // argument is null, and gains a one-day expiry and the HttpOnly attribute,
                    // which makes WinINet store it as a persistent cookie.
                    string cookieValueWithAttributes = cookie + $"; expires=" + DateTime.UtcNow.AddDays(1).ToString(CookieExpiryFormat) + $"; HttpOnly";
                    InternetSetCookieEx(urlname, null, cookieValueWithAttributes, INTERNET_COOKIE_HTTPONLY, IntPtr.Zero);
                }

                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Failure to get a UNC path stops the call. Failure to set cookies is only logged, as an
        /// error for SharePoint Online and as information otherwise, and the call still returns
        /// true with the UNC path.
        /// </summary>
        public static bool TryEnsureUncPathAndCookies(string itemUrl, out string uncPath)
        {
            if (string.IsNullOrEmpty(itemUrl))
            {
                uncPath = string.Empty;
                return false;
            }

            var success = TryGetUncFromHttpPath(itemUrl, out uncPath);
            if (!success)
            {
                Trace.WriteWarning($"Could not get UNC path for url:" + itemUrl);

                return false;
            }

            var cookieSuccess = TrySetAuthCookies(itemUrl);
            if (!cookieSuccess)
            {
                string msg = $"Could not set auth Cookies for item url:" + itemUrl + $". Open using UNC path may not work as expected.";

                if (SPOUtility.IsSharePointOnline(itemUrl))
                {
                    Trace.WriteError(msg);
                }
                else
                {
                    Trace.WriteInformation(msg);
                }
            }

            return true;
        }

        /// <summary>
        /// Returns false only when no UNC path can be resolved. If the file does not appear to
        /// exist, only a warning is logged, and the path is still passed to shell32's
        /// ShellExec_RunDLL, which opens it with its associated application.
        /// </summary>
        public static bool TryOpen(string itemUrl)
        {
            var success = TryEnsureUncPathAndCookies(itemUrl, out string uncPath);

            if (!success)
            {
                return false;
            }

            if (!System.IO.File.Exists(uncPath))
            {
                Trace.WriteWarning($"Couldn't determine whether '{uncPath}' exists. Open using UNC path might not succeed.");
            }

            Process.Start("rundll32.exe", $"shell32.dll,ShellExec_RunDLL \"{uncPath}\"");

            return true;
        }

        /// <summary>
        /// Uses the two-call buffer pattern: the first call with a zero length writes the required
        /// size into uiChars, and the second call fills a buffer of that size. A return of 0 counts
        /// as success.
        /// </summary>
        private static bool TryGetUncFromHttpPath(string httpPath, out string uncPath)
        {
            // The URL is encoded into an absolute URI before it is passed to the WebDAV lookup.
            httpPath = UrlUtility.CreateEncodedAbsoluteUri(httpPath);

            StringBuilder sUNCPath = new StringBuilder();
            uint uiChars = 0;

            FileUtils.DavGetUNCFromHTTPPath(httpPath, sUNCPath, ref uiChars);

            sUNCPath = new StringBuilder((int)uiChars);
            if (FileUtils.DavGetUNCFromHTTPPath(httpPath, sUNCPath, ref uiChars) == (uint)0)
            {
                uncPath = sUNCPath.ToString();
                return true;
            }
            else
            {
                uncPath = string.Empty;
                return false;
            }
        }
    }
}
