/*
 * Pairs a CSOM site's id with a URL supplied by the caller rather than read from the site.
 */
using Microsoft.SharePoint.Client;
using System;

namespace RallaVik.DMF.PnpCore.Domain.Csom
{
    public class CsomSite
    {
        public Guid Id { get; private set; }

        public string Url { get; private set; }

        public CsomSite(Site site, string url)
        {
            Id = site.Id;
            Url = url;
        }
    }
}
