/*
 * A single internal key string for an open term set on taxonomy columns.
 */
using System;

namespace RallaVik.DMF.PnpCore.Domain.Common
{
    // ReSharper disable once InconsistentNaming
    internal static class SiteColumnTaxonomyHashTags
    {
        internal const String TermSetOpen = "TermSet_Open";
    }
}
