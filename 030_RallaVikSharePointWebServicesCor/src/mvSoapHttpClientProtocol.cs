/*
 * SOAP proxy base that implements IServiceClient explicitly over the inherited Url, Credentials
 * and CookieContainer, and passes each web request it creates through ConfigureRequest.
 */
using System;
using System.Net;
using System.Web.Services.Protocols;

namespace RallaVik.SharePoint.WebServices.Core
{
    public class mvSoapHttpClientProtocol : SoapHttpClientProtocol, IServiceClient
    {
        protected override WebRequest GetWebRequest(Uri uri)
        {
            var webRequest = base.GetWebRequest(uri);
            this.ConfigureRequest(webRequest);

            return webRequest;
        }

        /// <summary>
        /// Builds a new Uri from the string Url on each read, so a relative or empty Url throws
        /// here.
        /// </summary>
        Uri IServiceClient.Url => new Uri(this.Url);

        ICredentials IServiceClient.Credentials { get => this.Credentials; set => this.Credentials = value; }
        CookieContainer IServiceClient.CookieContainer { get => this.CookieContainer; set => this.CookieContainer = value; }
        public string AuthorizationHeader { get; set; }
        // Duplicated in mvWebClient because IServiceClient is implemented explicity above
    }
}
