/*
 * Wraps SharePoint REST calls made through clients from AuthenticationManager. The site,
 * list-title and folder existence checks block on async calls through AsyncHelper.RunSync. They
 * map 200 or 403 to true, and 404, any other status or any error to false. Other methods fetch hub
 * sites, the root web URL of a site collection, and the lowest or highest item ID of a list.
 * Errors are logged instead of thrown, except in GetSiteCollectionUrl and the item-ID methods,
 * which do not catch.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using Newtonsoft.Json;
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.CommandExtensions.Models;
using RallaVik.DMF.CommandExtensions.NewSiteCollection.Configurations;
using RallaVik.DMF.CommandExtensions.NewSiteCollection.Rest;
using RallaVik.DMF.Interop;
using AuthenticationManager = RallaVik.DMF.Interop.AuthenticationManager;
using RallaVik.DMF.Interop.Utilities;

namespace RallaVik.DMF.CommandExtensions.Internal
{
    internal static partial class RestRequests
    {
        /// <summary>
        /// Returns an empty list when the reply is not 200 or the request fails. If an exception
        /// occurs while entries are being added, the entries added so far are still returned.
        /// </summary>
        internal static async Task<List<HubSite>> GetHubSitesAsync(string webApplicationUrl)
        {
            var hubSites = new List<HubSite>();

            try
            {
                var client = await AuthenticationManager.GetAuthenticatedHttpClientAsync(webApplicationUrl);
                // The headers go onto the client's defaults, so they apply to the request built
                // below.
                client.DefaultRequestHeaders.Add("Accept", "application/json;odata=verbose");
                client.DefaultRequestHeaders.Add("ContentType", "application/json;odata=verbose");

                var endpointUri = $"{webApplicationUrl}/_api/HubSites";

                var request = new HttpRequestMessage(HttpMethod.Get, endpointUri);

                using (var response = await client.SendAsync(request))
                {
                    if (response.StatusCode == HttpStatusCode.OK)
                    {
                        var stream = await response.Content.ReadAsStreamAsync();
                        using (var sr = new StreamReader(stream))
                        {
                            var hubSiteAsString = await sr.ReadToEndAsync();

                            var result = JsonConvert.DeserializeObject<JsonWrapper<RestHubSites>>(hubSiteAsString);
                            // A missing "d" or Results object yields no entries instead of a null
                            // dereference.
                            foreach (var hubSite in result?.d?.Results ?? new List<RestHubSite>())
                            {
                                if (hubSite.ID != "00000000-0000-0000-0000-000000000000")
                                {
                                    hubSites.Add(new HubSite
                                    {
                                        Url = hubSite.SiteUrl,
                                        Description = hubSite.Description,
                                        ID = hubSite.ID,
                                        LogoUrl = hubSite.LogoUrl,
                                        ParentHubSiteId = hubSite.ParentHubSiteId,
                                        SiteDesignId = hubSite.SiteDesignId,
                                        SiteId = hubSite.SiteId,
                                        Targets = hubSite.Targets,
                                        TenantInstanceId = hubSite.TenantInstanceId,
                                        Title = hubSite.Title
                                    });
                                }
                            }

                            return hubSites;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Logging.LogError(e);
            }

            return hubSites;
        }

        /// <summary>
        /// Reads the URL of the root web of the site collection that contains siteUrl. Failures are
        /// not caught and reach the caller.
        /// </summary>
        internal static string GetSiteCollectionUrl(string siteUrl)
        {
            siteUrl = siteUrl.TrimEnd('/');
            var endpointUri = $"{siteUrl}/_api/site/RootWeb/Url";

            return RequestHelper.Get<ResultWeb>(siteUrl, endpointUri).Url;
        }

        internal static bool CheckSiteExists(string url)
        {
            try
            {
                url = url.TrimEnd('/');
                var endpointUri = $"{url}/_api/web/title";

                // RunSync blocks the calling thread until the authenticated client is ready.
                var client = AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedHttpClientAsync(url));
                client.DefaultRequestHeaders.Add("Accept", "application/json; odata=verbose");
                var request = new HttpRequestMessage(HttpMethod.Get, endpointUri);

                using (var response = AsyncHelper.RunSync(() => client.SendAsync(request)))
                {
                    // A 403 counts as existing, just like a 200. A 404 means absent, and every
                    // other status falls through to false.
                    switch (response.StatusCode)
                    {
                        case HttpStatusCode.OK:
                        case HttpStatusCode.Forbidden:
                            return true;
                        case HttpStatusCode.NotFound:
                            return false;
                    }
                }
            }
            catch (Exception e)
            {
                Logging.LogError(e);
            }

            return false;
        }

        /// <summary>
        /// Both sides are trimmed so exactly one slash joins them; for example, "/sites/a/" and
        /// "/team/" become "/sites/a" plus "/" plus the encoded "team".
        /// </summary>
        internal static bool CheckSiteUrlExists(string url, string siteLeafUrl)
        {
            url = url.TrimEnd('/');
            siteLeafUrl = siteLeafUrl.Trim('/');
            return CheckSiteExists($"{url}/{DMFUrlUtility.EscapeAndEncodeUrlComponent(siteLeafUrl)}");
        }

        internal static bool CheckLibraryTitleExists(string url, string listTitle)
        {
            try
            {
                url = url.TrimEnd('/');
                // The title is escaped and encoded by DMFUrlUtility before it goes inside the
                // quoted GetByTitle argument.
                var endpointUri = $"{url}/_api/Lists/GetByTitle('{DMFUrlUtility.EscapeAndEncodeUrlComponent(listTitle)}')";

                var client = AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedHttpClientAsync(url));
                client.DefaultRequestHeaders.Add("Accept", "application/json; odata=verbose");
                var request = new HttpRequestMessage(HttpMethod.Get, endpointUri);

                using (var response = AsyncHelper.RunSync(() => client.SendAsync(request)))
                {
                    switch (response.StatusCode)
                    {
                        case HttpStatusCode.OK:
                        case HttpStatusCode.Forbidden:
                            return true;
                        case HttpStatusCode.NotFound:
                            return false;
                    }
                }
            }
            catch (Exception e)
            {
                Logging.LogError(e);
            }

            return false;
        }

        /// <summary>
        /// The request goes to the root web of the site collection and addresses the folder by its
        /// full server-relative path, not by a path relative to url.
        /// </summary>
        internal static bool CheckLibraryUrlExist(string url, string listLeafUrl)
        {
            try
            {
                url = url.TrimEnd('/');
                var listUrl = $"{url}/{listLeafUrl}";
                // Failures here are not handled by GetSiteCollectionUrl, so they land in the catch
                // below and yield false.
                var siteCollectionUri = GetSiteCollectionUrl(url);
                // Single quotes are doubled because the path becomes a quoted OData alias value;
                // the leading slash is kept so the path stays server-relative.
                var serverRelativeUrl = DMFUrlUtility.GetServerRelativeUrl(listUrl).Replace("'", "''");

                // The path goes in through the @v alias instead of sitting inside the
                // function-call parentheses.
                var endpointUri = $"{siteCollectionUri}/_api/web/GetFolderByServerRelativeUrl(@v)/Properties?@v='{serverRelativeUrl}'";

                var client = AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedHttpClientAsync(url));
                client.DefaultRequestHeaders.Add("Accept", "application/json; odata=verbose");
                var request = new HttpRequestMessage(HttpMethod.Get, endpointUri);

                using (var response = AsyncHelper.RunSync(() => client.SendAsync(request)))
                {
                    switch (response.StatusCode)
                    {
                        case HttpStatusCode.OK:
                        case HttpStatusCode.Forbidden:
                            return true;
                        case HttpStatusCode.NotFound:
                            return false;
                    }
                }
            }
            catch (Exception e)
            {
                Logging.LogError(e);
            }

            return false;
        }

        /// <summary>
        /// Descending order with $top=1 returns the highest ID; for example, IDs 3, 7 and 12 give
        /// 12.
        /// </summary>
        internal static async Task<int> GetLastItemIdAsync(string webUrl, string listTitle)
        {
            return await GetFirstOrLastItemIdAsync(webUrl, listTitle, "desc");
        }

        /// <summary>
        /// Ascending order returns the lowest ID, which is 3 for the same list.
        /// </summary>
        internal static async Task<int> GetFirstItemIdAsync(string webUrl, string listTitle)
        {
            return await GetFirstOrLastItemIdAsync(webUrl, listTitle, "asc");
        }

        /// <summary>
        /// Requests only the Id column of one item. An empty list or a null reply gives -1, while
        /// request failures are not caught.
        /// </summary>
        private static async Task<int> GetFirstOrLastItemIdAsync(string webUrl, string listTitle, string order)
        {
            // Trimming the slash avoids a doubled slash before /_api.
            webUrl = webUrl.TrimEnd('/');
            var endpointUri = $"{webUrl}/_api/web/lists/getByTitle('{DMFUrlUtility.EscapeAndEncodeUrlComponent(listTitle)}')/items?$orderBy=Id {order}&$top=1&$select=Id";

            var results = await RequestHelper.GetAsync<Results<ListItem>>(webUrl, endpointUri);
            return results?.results?.FirstOrDefault()?.Id ?? -1;
        }
    }
}
