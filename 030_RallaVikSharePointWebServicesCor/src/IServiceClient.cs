/*
 * Common surface over the SOAP, WCF, HttpClient and WebClient wrappers, so authentication code can
 * read Url and set credentials, cookies or a bearer header on any of them; ConfigureRequest
 * applies the shared user agent, the no-redirect setting and the Authorization header to a
 * WebRequest.
 */
using System;
using System.Net;
using System.Net.Http;

namespace RallaVik.SharePoint.WebServices.Core
{
    public interface IServiceClient : IDisposable
    {
        Uri Url { get; }
        ICredentials Credentials { get; set; }
        CookieContainer CookieContainer { get; set; }
        string AuthorizationHeader { get; set; }      // supports AAD
    }

    public static class IServiceClientExtensions
    {
        public static void ConfigureRequest(this IServiceClient client, WebRequest request)
        {
            if (request is HttpWebRequest httpWebRequest)
            {
                httpWebRequest.UserAgent = ServiceManager.DefaultUserAgent;
                // Redirect responses come back to the caller instead of being followed.
                httpWebRequest.AllowAutoRedirect = false;
            }
            if (!string.IsNullOrWhiteSpace(client.AuthorizationHeader))
            {
                request.Headers[HttpRequestHeader.Authorization] = client.AuthorizationHeader;
            }
        }
    }
}
