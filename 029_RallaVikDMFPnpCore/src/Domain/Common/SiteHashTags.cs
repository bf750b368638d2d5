/*
 * Internal key strings for a site's base template, description, title and URL segment name, each
 * prefixed SITE_.
 */
using System;

namespace RallaVik.DMF.PnpCore.Domain.Common
{
    // ReSharper disable once InconsistentNaming
    internal static class SiteHashTags
    {
        internal const String BaseSiteTemplate = "SITE_BASESITETEMPLATE";
        internal const String Description = "SITE_DESCRIPTION";
        internal const String Title = "SITE_TITLE";
        internal const String UrlSegmentName = "SITE_URLSEGMENTNAME";
    }
}
