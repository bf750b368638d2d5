using System.Globalization;
using System.Net;
using System.Threading.Tasks;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.SharePoint.WebServices.Core;

namespace RallaVik.DMF.LocalService.Utilities
{
    /// <summary>
    /// The URL tests and requests the service's files call on a URL string.
    /// </summary>
    internal static class UrlStringExtensions
    {
        internal static bool IsLiteServer(this string url) => ServiceUtils.IsLiteServer(url);

        internal static bool Is365(this string url) => DMFUtilities.ServerUtils.Is365(url);

        internal static bool IsSharePointOnline(this string url) => UrlUtility.IsSharePointOnline(url);

        internal static Server GetServerFromUrl(this string url) => ServiceUtils.GetServerFromUrl(url);

        internal static string GetServerRelativeURLForLiteServer(this string webUrl, string url) =>
            LiteServerUtils.GetServerRelativeURLForLiteServer(webUrl, url);

        internal static mvWebRequest CreateGET(this string requestUrl, string webUrl) => mvWebRequest.CreateGET(requestUrl, webUrl);

        internal static CultureInfo GetCultureInfo(this string url, Server server) => CultureInfoUtils.GetCultureInfo(url, server, true);

        /// <summary>The response, also when the server answered with an error status.</summary>
        internal static async Task<HttpWebResponse> TryGetResponseAsync(this HttpWebRequest request)
        {
            try
            {
                return (HttpWebResponse)await request.GetResponseAsync().ConfigureAwait(false);
            }
            catch (WebException ex) when (ex.Response is HttpWebResponse response)
            {
                return response;
            }
        }
    }
}
