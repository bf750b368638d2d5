/*
 * Holds a fixed endpoint address along with settable credentials, cookie container and
 * authorization header for an IServiceClient; the class only stores these values and sends no
 * requests itself.
 */
using RallaVik.SharePoint.WebServices.Core;
using System;
using System.Net;

namespace RallaVik.SharePoint.WebServices.DMF {
    public class AuthServiceClient : IServiceClient
    {
        
        public Uri Url { get; }
        public ICredentials Credentials { get; set; }
        public CookieContainer CookieContainer { get; set; }
        public string AuthorizationHeader { get; set; }

        /// <summary>
        /// The Uri constructor throws if path is null or not an absolute URI. The Uri overload
        /// stores whatever it is given, including null.
        /// </summary>
        public AuthServiceClient(string path)
        {
            Url = new Uri(path);
        }
        public AuthServiceClient(Uri path)
        {
            Url = path;
        }

        // Holds no resources of its own.
        public void Dispose()
        {
        }

    }
}
