using System;
using Microsoft.SharePoint.Client;
using RallaVik.DMF.Interop;
using RallaVik.Solutions.Provisioning.Helpers;
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Domain
{
    /// <summary>
    /// Client contexts signed in as the DMF user (003's AuthenticationManager).
    /// </summary>
    [Serializable]
    public class DmfClientContextFactory : IClientContextFactory
    {
        public ClientContext CreateClient(string url)
        {
            var context = AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedContextAsync(url));
            context.FormDigestHandlingEnabled = true;
            return context;
        }
    }

    /// <summary>
    /// HTTP clients signed in as the DMF user.
    /// </summary>
    [Serializable]
    public class DmfHttpClientFactory : IHttpClientFactory
    {
        public System.Net.Http.HttpClient CreateGraphClient(string url) => AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedHttpClientAsync(url));

        public System.Net.Http.HttpClient CreateSharePointClient(string url) => AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedHttpClientAsync(url));
    }
}
