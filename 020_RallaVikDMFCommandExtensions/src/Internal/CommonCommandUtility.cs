/*
 * Finds a numbering list for a tree item and builds icons from resources in this assembly.
 * TryGetNumberingList first resolves a direct list URL through a REST folder lookup. If that
 * fails, it searches by title in the item's web, then its site collection, then the host root.
 * Each candidate is confirmed by a title-existence request. Web and site URLs come from the item's
 * tree ancestors where possible, and otherwise from context info fetched on a worker thread.
 * Failures are logged and reported as (false, null, null) instead of being thrown.
 */
using System;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using Newtonsoft.Json;
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.CommandExtensions.Models;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Controls;
using RallaVik.DMF.Interop.Utilities;

namespace RallaVik.DMF.CommandExtensions.Internal
{
    internal static class CommonCommandUtility
    {
        private const string AssemblyName = "RallaVik.DMF.CommandExtensions";

        /// <summary>
        /// Each pack URI points at a resource inside this assembly, one per scale factor; for
        /// example, iconComponentPath "Images" with iconName "a.png" resolves to
        /// component/Images/a.png.
        /// </summary>
        internal static System.Windows.Controls.Image GetDpiAwareIcon(string iconComponentPath, string iconName, string iconName2x, string iconName3x, string iconName4x)
        {
            return new DpiAwareBitmapImage
            {
                UriSource = new Uri($"pack://application:,,,/{AssemblyName};component/{iconComponentPath}/{iconName}"),
                UriSource2x = new Uri($"pack://application:,,,/{AssemblyName};component/{iconComponentPath}/{iconName2x}"),
                UriSource3x = new Uri($"pack://application:,,,/{AssemblyName};component/{iconComponentPath}/{iconName3x}"),
                UriSource4x = new Uri($"pack://application:,,,/{AssemblyName};component/{iconComponentPath}/{iconName4x}")
            };
        }

        /// <summary>
        /// A URL hit counts only if the web also passes a title lookup for the returned name.
        /// Otherwise, or when listUrl is blank, the display-name search runs. Blank inputs or any
        /// exception, including an item.Path that new Uri rejects further down, give (false, null,
        /// null).
        /// </summary>
        internal static async Task<(bool found, string webUrl, string listTitle)> TryGetNumberingList(IDMFTreeViewItem item, string listUrl, string listDisplayName)
        {
            try
            {
                // If the list URL is valid try to get the web and title from the direct URL first.
                if (!string.IsNullOrWhiteSpace(listUrl))
                {
                    var (found, listWebUrl, listName) = await TryGetNumberingListUsingUrl(listUrl);
                    if (found && await VerifyWebHasList(listWebUrl, listName))
                    {
                        return (true, listWebUrl, listName);
                    }
                }

                // If we just have a list title, search for the list.
                if (!string.IsNullOrWhiteSpace(listDisplayName))
                {
                    var webUrl = GetWebUrl(item);
                    var siteUrl = string.Empty;
                    // GetWebUrl returns empty when all its sources fail. The context lookup then
                    // runs again and also fills siteUrl, so the search does not need to resolve
                    // it.
                    if (string.IsNullOrWhiteSpace(webUrl))
                    {
                        (webUrl, siteUrl) = await GetContextUrlsAsync(item.Path);
                    }

                    return await SearchForNumberingList(item, webUrl, siteUrl, listDisplayName);
                }
            }
            catch (Exception e)
            {
                Logging.LogError(e);
            }

            return (false, null, null);
        }

        /// <summary>
        /// Walks up to the nearest web-application node and gives up at a Servers node or at the
        /// top of the tree.
        /// </summary>
        internal static bool TryGetParentWebApp(IDMFTreeViewItem item, out IDMFTreeViewItem webItem)
        {
            return TryGetParentOrSelfByType(item, TreeItemTypes.WebApplication, TreeItemTypes.Servers, out webItem);
        }

        /// <summary>
        /// Given the item to start with, conduct a series of attempts to locate the numbering list.
        /// 1) Item's web URL.  Search for the list title in the item's WebUrl (if provided) and the item's context web URL (if available).
        /// 2) The site collection URL (parent of the web URL).
        /// 3) The root site (tenant URL).
        /// </summary>
        /// <param name="item">Tree item.</param>
        /// <param name="webUrl">The SharePoint site web URL.</param>
        /// <param name="siteUrl">The site collection top site URL.</param>
        /// <param name="numberingListTitle">Numbering list title.</param>
        private static async Task<(bool, string, string)> SearchForNumberingList(IDMFTreeViewItem item, string webUrl, string siteUrl, string numberingListTitle)
        {
            // The steps go from the narrowest scope to the widest and stop at the first web whose
            // title lookup succeeds, so a list in the item's own web wins over a same-named list
            // higher up.
            if (await VerifyWebHasList(webUrl, numberingListTitle))
            {
                return (true, webUrl, numberingListTitle);
            }

            // siteUrl is blank unless the caller got it from context info. The nearest
            // site-collection ancestor's Path is preferred because it needs no request.
            if (string.IsNullOrWhiteSpace(siteUrl))
            {
                if (TryGetParentSiteCollection(item, out var parentItem) && !string.IsNullOrWhiteSpace(parentItem.Path))
                {
                    siteUrl = parentItem.Path;
                }
                else
                {
                    (_, siteUrl) = await GetContextUrlsAsync(item.Path);
                }
            }

            // Trailing slashes and letter case are ignored, so "/sites/A/" equals "/sites/a" and
            // the web already checked above is not queried again.
            var webUrlAndSiteUrlAreDifferent = webUrl != null && siteUrl != null && !webUrl.TrimEnd(new [] { '/' })
                .Equals(siteUrl.TrimEnd('/'), StringComparison.OrdinalIgnoreCase);

            if (webUrlAndSiteUrlAreDifferent && await VerifyWebHasList(siteUrl, numberingListTitle))
            {
                return (true, siteUrl, numberingListTitle);
            }

            // GetLeftPart(UriPartial.Authority) keeps only scheme, host and port and drops every
            // path segment, which gives the host's root web.
            var rootSiteUrl = new Uri(item.Path).GetLeftPart(UriPartial.Authority);
            if (await VerifyWebHasList(rootSiteUrl, numberingListTitle))
            {
                return (true, rootSiteUrl, numberingListTitle);
            }

            return (false, null, null);
        }

        /// <summary>
        /// Resolves the list's web from context info, then asks that web's REST API for the folder
        /// "Lists/&lt;last URL segment&gt;" and returns the folder's Name as the list title. Any
        /// failure is logged and yields (false, null, null).
        /// </summary>
        private static async Task<(bool, string, string)> TryGetNumberingListUsingUrl(string listUrl)
        {
            try
            {
                var (numberingListWebUrl, _) = await GetContextUrlsAsync(listUrl);

                if (string.IsNullOrWhiteSpace(numberingListWebUrl) || string.IsNullOrWhiteSpace(listUrl))
                {
                    return (false, null, null);
                }

                numberingListWebUrl = numberingListWebUrl.TrimEnd('/');
                // Only the final segment of listUrl is kept, so a URL ending in /Lists/Numbers
                // yields "Lists/Numbers". A trailing slash stays part of that segment.
                var serverRelativePath = $"Lists/{new Uri(listUrl).Segments.LastOrDefault()}";
                var restRequest = new mvWebRequest($"{numberingListWebUrl}/_api/web/GetFolderByServerRelativeUrl('{serverRelativePath}')", numberingListWebUrl)
                {
                    Accept = "application/json; odata=verbose"
                };
                
                using (var response = restRequest.GetResponse() as HttpWebResponse)
                {
                    if (response == null)
                    {
                        return (false, null, null);
                    }

                    using (var responseStream = response.GetResponseStream())
                    {
                        if (responseStream == null)
                        {
                            return (false, null, null);
                        }

                        using (var sr = new System.IO.StreamReader(responseStream))
                        {
                            // The verbose OData reply wraps the folder in a "d" object, and its
                            // Name becomes the title the caller verifies.
                            var restFolder = JsonConvert.DeserializeObject<RestResponseBody<SiteRequest>>(await sr.ReadToEndAsync());

                            return (true, numberingListWebUrl, restFolder.d.Name);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Logging.LogError(e);
                return (false, null, null);
            }
        }

        /// <summary>
        /// Gets the web URL of the item.
        /// </summary>
        /// <param name="item">Tree item.</param>
        /// <returns>The web URL.</returns>
        private static string GetWebUrl(IDMFTreeViewItem item)
        {
            // The mask test passes only when every flag of BaseItemType lies inside the mask; for
            // example, Folder matches Library|Folder|DocumentSet, while Site does not.
            if (item.BaseItemType == (item.BaseItemType & (TreeItemTypes.Library | TreeItemTypes.Folder | TreeItemTypes.DocumentSet)) &&
                !string.IsNullOrWhiteSpace(item.WebUrl))
            {
                return item.WebUrl;
            }

            if (TryGetParentWeb(item, out var webItem) &&
                !string.IsNullOrWhiteSpace(webItem.Path))
            {
                return webItem.Path;
            }
            
            // Otherwise, get the web URL from the context info.
            return RequestHelper.GetContextInfo(item.Path)?.GetContextWebInformation?.WebFullUrl ?? string.Empty;
        }

        private static bool TryGetParentWeb(IDMFTreeViewItem item, out IDMFTreeViewItem webItem)
        {
            return TryGetParentOrSelfByType(item, TreeItemTypes.SiteCollection | TreeItemTypes.Site, TreeItemTypes.WebApplication | TreeItemTypes.Servers, out webItem);
        }

        private static bool TryGetParentSiteCollection(IDMFTreeViewItem item, out IDMFTreeViewItem webItem)
        {
            return TryGetParentOrSelfByType(item, TreeItemTypes.SiteCollection, TreeItemTypes.WebApplication | TreeItemTypes.Servers, out webItem);
        }

        /// <summary>
        /// Recursive walk up item.Parent. It returns the first node, the item itself included,
        /// whose flags all fall within types. It fails at a node whose flags all fall within
        /// parentTypesToBreak, or when the chain ends in null. The types test runs first, so a node
        /// matching both masks counts as found. Exceptions are logged and treated as not found.
        /// </summary>
        private static bool TryGetParentOrSelfByType(IDMFTreeViewItem item, TreeItemTypes types, TreeItemTypes parentTypesToBreak, out IDMFTreeViewItem parentItem)
        {
            try
            {
                if (item == null)
                {
                    parentItem = null;
                    return false;
                }

                if (item.BaseItemType == (item.BaseItemType & types))
                {
                    parentItem = item;
                    return true;
                }

                if (item.BaseItemType == (item.BaseItemType & parentTypesToBreak))
                {
                    parentItem = null;
                    return false;
                }
                
                return TryGetParentOrSelfByType(item.Parent, types, parentTypesToBreak, out parentItem);
            }
            catch (Exception e)
            {
                Logging.LogError($"{nameof(GetWebUrl)} - {e}");
                parentItem = null;
                return false;
            }
        }

        /// <summary>
        /// Runs the blocking context-info request on the thread pool. Errors are logged, and a URL
        /// missing from the reply comes back as an empty string, never null.
        /// </summary>
        internal static async Task<(string webUrl, string siteUrl)> GetContextUrlsAsync(string url)
        {
            var webUrl = string.Empty;
            var siteUrl = string.Empty;
            await Task.Run(() =>
            {
                try
                {
                    var contextInfo = RequestHelper.GetContextInfo(url);
                    webUrl = contextInfo?.GetContextWebInformation?.WebFullUrl ?? string.Empty;
                    siteUrl = contextInfo?.GetContextWebInformation?.SiteFullUrl ?? string.Empty;
                }
                catch (Exception e)
                {
                    Logging.LogError(e);
                }
            });

            return (webUrl, siteUrl);
        }

        /// <summary>
        /// No request is made when either argument is blank; otherwise the blocking REST check runs
        /// on the thread pool, and a 403 from it also counts as present.
        /// </summary>
        private static async Task<bool> VerifyWebHasList(string webUrl, string listTitle)
        {
            return await Task.Run(() =>
                !string.IsNullOrWhiteSpace(webUrl) && !string.IsNullOrWhiteSpace(listTitle) &&
                RestRequests.CheckLibraryTitleExists(webUrl, listTitle));
        }
    }
}
