using RallaVik.DMF.Interop.Internal;
using System.Collections.Generic;
using System.Net.Http;

namespace RallaVik.DMF.Interop
{
    /// <summary>
    /// Used to create an instance of a credentialed HttpClient based on passed arguments.
    /// </summary>
    public static class mvHttpClient
    {
        /// <summary>
        /// Runs once before the first Create, so credential providers are registered before any
        /// client is built.
        /// </summary>
        static mvHttpClient()
        {
            CredentialProviderUtility.EnsureProviders();
        }

        /// <summary>
        /// Creates the specified HttpClient instance.
        /// </summary>
        /// <param name="webPath">The web path.</param>
        /// <returns></returns>
        public static HttpClient Create(string webPath = null)
        {
            // The caller owns the returned client. A null webPath is allowed by the signature.
            return new SharePoint.WebServices.Core.mvHttpClient(webPath);
        }

        /// <summary>
        /// Creates the specified HttpClient instance.
        /// </summary>
        /// <param name="handlers">Optional message handlers to invoke.</param>
        /// <param name="webPath">The web path.</param>
        /// <returns></returns>
        public static HttpClient Create(IEnumerable<DelegatingHandler> handlers, string webPath = null)
        {
            return new SharePoint.WebServices.Core.mvHttpClient(handlers, webPath);
        }
    }
}
