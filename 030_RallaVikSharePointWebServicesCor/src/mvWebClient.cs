using System;
using System.Net;

namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// WebClient that authenticates per request and passes its own cookies and header to each one.
    /// </summary>
    public class mvWebClient : WebClient, IServiceClient
    {
        private readonly string _webUrl;

        public Uri Url { get; private set; }
        ICredentials IServiceClient.Credentials { get => Credentials; set => Credentials = value; }
        public CookieContainer CookieContainer { get; set; }
        public string AuthorizationHeader { get; set; }

        public mvWebClient(string webUrl)
        {
            _webUrl = webUrl;
        }

        // Setting client here or in DownloadDataCore causes DownloadFile to fail with (401): Unauthorized.
        protected override System.Net.WebRequest GetWebRequest(Uri address)
        {
            // do not set this.Client here!
            Url = address;
            // The cast assumes an HTTP or HTTPS address; other schemes throw here.
            var request = (HttpWebRequest)base.GetWebRequest(address);
            // Authentication happens after the request is created and before credentials and
            // cookies are copied onto it, so they carry the results.
            ServiceAuthenticator.EnsureAuthenticated(_webUrl, this, true);

            request.Credentials = Credentials;
            request.CookieContainer = CookieContainer;
            this.ConfigureRequest(request);
            // Duplicated in mvSoapHttpClientProtocol because IServiceClient is implemented explicity there

            return request;
        }

        protected override WebResponse GetWebResponse(WebRequest request)
        {
            // The executor is given the web URL with pathIsWebPath false.
            return ServiceExecutor.Execute(_webUrl, this,
                // ReSharper disable once ConvertClosureToMethodGroup - needed for proper manipulation of stacktrace
                () => base.GetWebResponse(request), false);
        }
    }
}
