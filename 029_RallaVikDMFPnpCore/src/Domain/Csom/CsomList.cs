/*
 * List snapshot that adds the list URL and URL segment supplied by the caller and derives the site
 * URL from that URL through UrlHelper.GetParentUrl.
 */
using Microsoft.SharePoint.Client;
using RallaVik.DMF.PnpCore.Helpers;

namespace RallaVik.DMF.PnpCore.Domain.Csom
{
    public class CsomList : CsomListBase
    {
        public string Url { get; private set; }
        public string UrlSegment { get; private set; }

        public string GetSiteUrl()
        {
            return UrlHelper.GetParentUrl(Url);
        }

        public CsomList(List list, string url, string urlSegment) : base(list)
        {
            Url = url;
            UrlSegment = urlSegment;
        }
    }
}
