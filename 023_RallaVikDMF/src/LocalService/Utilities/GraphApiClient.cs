/*
 * Calls the Microsoft Graph v1.0 REST API with a bearer token obtained for a given SharePoint path
 * and deserializes the JSON replies into drive, item and identity types. The three Get helpers
 * only build a relative URL for GetAsync, while PostDriveChildAsync builds its own POST. Every
 * request first calls GetTokenAsync and then goes through the one shared HttpClient. Any
 * non-success status is turned into a GraphApiException by ThrowGraphApiExceptionAsync.
 */
using RallaVik.DMF.ServiceTypes.OneDrive;
using RallaVik.SharePoint.WebServices.Core;
using Newtonsoft.Json;
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;

namespace RallaVik.DMF.LocalService.Utilities
{
    using Identity = RallaVik.DMF.ServiceTypes.OneDrive.Identity;
    internal static class GraphApiClient
    {
        /// <summary>
        /// The BaseAddress below ends in "/v1.0/"; the trailing slash makes relative URLs such as
        /// "me/drive" resolve under v1.0 instead of replacing it.
        /// </summary>
        private const string GraphRoot = "https://graph.microsoft.com";

        /// <summary>
        /// Shared static HttpClient — do not dispose; reuse across all calls.
        /// </summary>
        private static readonly HttpClient s_httpClient = new HttpClient
        {
            BaseAddress = new Uri(GraphRoot + "/v1.0/")
        };

        internal static Task<BaseItem> GetMyDriveAsync(string path, string select)
        {
            // select is placed in the query string unescaped, so it must already be a valid
            // $select value.
            return GetAsync<BaseItem>(path, $"me/drive?$select={select}");
        }

        internal static Task<RemoteItem> GetShareDriveItemAsync(string path, string encodedSharingUrl, string select)
        {
            // encodedSharingUrl goes into the path unchanged, so it must already be encoded as a
            // URL segment.
            return GetAsync<RemoteItem>(path, $"shares/{encodedSharingUrl}/driveItem?$select={select}");
        }

        internal static Task<Identity> GetMeAsync(string path, string select)
        {
            return GetAsync<Identity>(path, $"me?$select={select}");
        }

        internal static async Task<RemoteItem> PostDriveChildAsync(string path, string driveId, System.Collections.Generic.Dictionary<string, object> body)
        {
            var token = await GetTokenAsync(path).ConfigureAwait(false);
            // Creates the item under the drive's root folder; body is serialized as-is, so its
            // keys become the Graph property names.
            using (var request = new HttpRequestMessage(HttpMethod.Post, $"drives/{driveId}/items/root/children"))
            {
                request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", token);
                request.Content = new StringContent(
                    JsonConvert.SerializeObject(body),
                    Encoding.UTF8,
                    "application/json");

                var response = await s_httpClient.SendAsync(request).ConfigureAwait(false);
                if (!response.IsSuccessStatusCode)
                {
                    // This call always throws, so the deserialization below runs only for success
                    // codes.
                    await ThrowGraphApiExceptionAsync(response).ConfigureAwait(false);
                }

                return JsonConvert.DeserializeObject<RemoteItem>(
                    await response.Content.ReadAsStringAsync().ConfigureAwait(false));
            }
        }

        private static async Task<T> GetAsync<T>(string path, string relativeUrl)
        {
            // path is used only to choose the cloud and obtain the token; the request itself goes
            // to Graph.
            var token = await GetTokenAsync(path).ConfigureAwait(false);
            using (var request = new HttpRequestMessage(HttpMethod.Get, relativeUrl))
            {
                request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", token);
                var response = await s_httpClient.SendAsync(request).ConfigureAwait(false);
                if (!response.IsSuccessStatusCode)
                {
                    await ThrowGraphApiExceptionAsync(response).ConfigureAwait(false);
                }

                var body = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                return JsonConvert.DeserializeObject<T>(body);
            }
        }

        private static async Task ThrowGraphApiExceptionAsync(HttpResponseMessage response)
        {
            var body = await response.Content.ReadAsStringAsync().ConfigureAwait(false);

            // When the body is not JSON or has no error object, envelope or its error stays null,
            // so the raw body becomes the message and ErrorCode is null.
            GraphErrorEnvelope envelope = null;
            try
            {
                envelope = JsonConvert.DeserializeObject<GraphErrorEnvelope>(body);
            }
            catch (JsonException)
            {
                // Non-JSON error body — fall through to generic exception
            }

            throw new GraphApiException(
                response.StatusCode,
                envelope?.error?.code,
                envelope?.error?.message ?? body);
        }

        internal static async Task<string> GetTokenAsync(string path)
        {
            // Returns null, with no sign-in, for paths that are not SharePoint Online or that
            // belong to the China or US Government clouds; callers then place that null in the
            // Bearer header.
            if (!UrlUtility.IsSharePointOnline(path, out var cloudInstance) || !IsGlobalCloud(cloudInstance))
            {
                return null;
            }

            var app = await LocalServiceTray.AadProvider
                .CreatePublicClientApplicationAsync(
                    path,
                    AadProvider.CommonAuthorityEndpoints[cloudInstance],
                    LocalServiceTray.AadProvider.DefaultAppInfo)
                .ConfigureAwait(false);

            // The ".default" scope requests the Graph permissions already granted to the app.
            var result = await LocalServiceTray.AadProvider
                .GetTokenAsync(app, new[] { "https://graph.microsoft.com/.default" })
                .ConfigureAwait(false);

            return result.AccessToken;
        }

        private static bool IsGlobalCloud(AzureCloudInstance cloudInstance)
        {
            return cloudInstance != AzureCloudInstance.China
                && cloudInstance != AzureCloudInstance.USGovernment;
        }
    }
}
