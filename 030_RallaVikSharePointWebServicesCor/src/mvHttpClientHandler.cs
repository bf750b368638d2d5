/*
 * Hides HttpClientHandler's protected SendAsync behind an internal method, so
 * mvDelegatingHttpClientHandler can call its inner handler directly.
 */
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace RallaVik.SharePoint.WebServices.Core
{
    internal class mvHttpClientHandler : HttpClientHandler
    {
        internal mvHttpClientHandler() : base() { }

        internal new Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            return base.SendAsync(request, cancellationToken);
        }
    }
}
