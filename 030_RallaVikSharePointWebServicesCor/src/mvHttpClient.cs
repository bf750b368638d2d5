/*
 * HttpClient whose pipeline ends in mvDelegatingHttpClientHandler, optionally wrapped by the given
 * delegating handlers, and which sends the shared default user agent; TryParseAdd skips a user
 * agent it cannot parse instead of throwing.
 */
using System.Collections.Generic;
using System.Net.Http;

namespace RallaVik.SharePoint.WebServices.Core
{
    public class mvHttpClient : HttpClient
    {
        public mvHttpClient(string webPath = null) : base(new mvDelegatingHttpClientHandler(webPath))
        {
            DefaultRequestHeaders.UserAgent.TryParseAdd(ServiceManager.DefaultUserAgent);
        }

        public mvHttpClient(IEnumerable<DelegatingHandler> handlers, string webPath = null)
            : base(HttpClientFactory.CreatePipeline(new mvDelegatingHttpClientHandler(webPath), handlers))
        {
            DefaultRequestHeaders.UserAgent.TryParseAdd(ServiceManager.DefaultUserAgent);
        }
    }
}
