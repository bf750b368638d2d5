/*
 * A single internal key string for a site collection's base site template.
 */
using System;

namespace RallaVik.DMF.PnpCore.Domain.Common
{
    internal static class SiteCollectionHashTags
    {
        internal const String BaseSiteTemplate = "SITECOLLECTION_BASESITETEMPLATE";
    }
}
