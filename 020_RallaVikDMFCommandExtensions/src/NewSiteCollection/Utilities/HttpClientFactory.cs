/*
 * Produces HttpClient instances for Microsoft Graph and SharePoint calls, running the asynchronous
 * authentication work synchronously so callers of the synchronous interface get a ready client.
 */
using System.Net.Http;
using System.Net.Http.Headers;
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.Interop;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.DMF.Interop.Types;

namespace RallaVik.DMF.CommandExtensions.NewSiteCollection.Utilities
{
    public class HttpClientFactory : IHttpClientFactory
    {
        public HttpClient CreateGraphClient(string url)
        {
            HttpClient client = new HttpClient();

            AuthenticationResult authResult = AsyncHelper.RunSync(async () => 
            {
                using var authManager = new AuthenticationManager();
                // The .default scope asks for the Graph permissions already configured for the app
                // rather than naming each one.
                return await authManager.AcquireTokenSilentAsync(url, new[] { "https://graph.microsoft.com/.default" });
            });

            string accessToken = authResult.AccessToken;

            // When the silent lookup returns no token, the client is still returned, only without
            // an Authorization header.
            if (!string.IsNullOrWhiteSpace(accessToken))
            {
                client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            }

            return client;
        }

        public HttpClient CreateSharePointClient(string url)
        {
            return AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedHttpClientAsync(url));
        }
    }
}
