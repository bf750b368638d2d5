/*
 * SOAP client that exposes its URL, credentials and cookies through IServiceClient and lets that
 * interface configure every web request it creates.
 */
using RallaVik.DMF.Interop.Internal;
using RallaVik.SharePoint.WebServices.Core;
using System;
using System.Net;
using System.Web.Services.Protocols;

namespace RallaVik.DMF.Interop
{
    public class mvSoapHttpClientProtocol : SoapHttpClientProtocol, IServiceClient
    {
        public string AuthorizationHeader
        {
            get;
            set;
        }

        /// <summary>
        /// A new Uri is built from the Url string on each read, so an unset or invalid Url throws
        /// here.
        /// </summary>
        Uri IServiceClient.Url => new Uri(Url);

        ICredentials IServiceClient.Credentials
        {
            get => Credentials;
            set => Credentials = value;
        }

        CookieContainer IServiceClient.CookieContainer
        {
            get => CookieContainer;
            set => CookieContainer = value;
        }

        protected override WebRequest GetWebRequest(Uri uri)
        {
            // Configuration runs after the base request is built, so it can add to or replace the
            // base settings.
            var result = base.GetWebRequest(uri);
            ((IServiceClient)this).ConfigureRequest(result);

            return result;
        }
    }
}
