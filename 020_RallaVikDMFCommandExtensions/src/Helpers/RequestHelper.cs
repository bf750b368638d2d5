using System;
using System.Net.Http;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using RallaVik.DMF.CommandExtensions.Models;
using RallaVik.DMF.Interop;

namespace RallaVik.DMF.CommandExtensions.Helpers
{
    /// <summary>
    /// REST calls to SharePoint in verbose OData. Get returns the reply's "d" object as T, or the raw reply when T
    /// is string; a failed call is logged and gives default.
    /// </summary>
    internal static class RequestHelper
    {
        internal static T Get<T>(string webUrl, string requestUrl)
        {
            return AsyncHelper.RunSync(() => GetAsync<T>(webUrl, requestUrl));
        }

        internal static Task<T> GetAsync<T>(string webUrl, string requestUrl)
        {
            return SendAsync<T>(webUrl, new HttpRequestMessage(HttpMethod.Get, requestUrl));
        }

        /// <summary>
        /// The context information (web and site collection URLs) of the web holding the URL.
        /// </summary>
        internal static ContextInfo GetContextInfo(string url)
        {
            string requestUrl = $"{url.TrimEnd('/')}/_api/contextinfo";
            return AsyncHelper.RunSync(() => SendAsync<ContextInfo>(url, new HttpRequestMessage(HttpMethod.Post, requestUrl)));
        }

        private static async Task<T> SendAsync<T>(string webUrl, HttpRequestMessage request)
        {
            try
            {
                var client = await AuthenticationManager.GetAuthenticatedHttpClientAsync(webUrl);
                request.Headers.Add("Accept", "application/json;odata=verbose");
                using (var response = await client.SendAsync(request))
                {
                    if (!response.IsSuccessStatusCode)
                    {
                        Logging.LogWarning($"Request to '{request.RequestUri}' returned {(int)response.StatusCode} {response.ReasonPhrase}.");
                        return default;
                    }

                    string json = await response.Content.ReadAsStringAsync();
                    if (typeof(T) == typeof(string))
                    {
                        return (T)(object)json;
                    }

                    var data = JObject.Parse(json)["d"];
                    return data == null ? default : data.ToObject<T>();
                }
            }
            catch (Exception ex)
            {
                Logging.LogError($"Request to '{request.RequestUri}' failed. {ex}");
                return default;
            }
        }
    }
}
