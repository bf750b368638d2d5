/*
 * Sends one request for requestUrl in the context of webFullUrl and returns the response, with
 * credential providers set up once by the static constructor.
 */
using RallaVik.DMF.Interop.Internal;
using System.Net;

namespace RallaVik.DMF.Interop
{
    public static class mvWebRequestWrapper
    {
        static mvWebRequestWrapper()
        {
            CredentialProviderUtility.EnsureProviders();
        }

        public static WebResponse ExecuteRequest(string webFullUrl, string requestUrl)
        {
            WebResponse webResponse;
            var mvWebRequest = SharePoint.WebServices.Core.mvWebRequest.Create(requestUrl, webFullUrl);
            webResponse = mvWebRequest.GetResponse();

            return webResponse;
        }
    }
}
