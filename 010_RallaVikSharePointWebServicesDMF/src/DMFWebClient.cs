/*
 * Extends mvWebClient so that whenever either GetWebResponse override succeeds, its response is
 * kept in WebResponse. Callers can then inspect the headers of the last request once it has
 * finished.
 */
using RallaVik.SharePoint.WebServices.Core;
using System;
using System.Net;

namespace RallaVik.SharePoint.WebServices.DMF
{
    // Represents a cookie-aware Web client for making web requests.
    public class DMFWebClient : mvWebClient
    {
        public DMFWebClient(string webUrl) : base(webUrl)
        {
        }

        /// <summary>
        /// This holds only the most recent response, and each new request replaces it. If the base
        /// call throws, the assignment is skipped and the earlier response stays.
        /// </summary>
        public WebResponse WebResponse { get; private set; }

        protected override WebResponse GetWebResponse(WebRequest request, IAsyncResult result)
        {
            return WebResponse = base.GetWebResponse(request, result);
        }

        protected override WebResponse GetWebResponse(WebRequest request)
        {
            return WebResponse = base.GetWebResponse(request);
        }
    }
}
