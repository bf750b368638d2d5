/*
 * Calculated and taxonomy field type names, with the same values as SiteColumnTypes in the PnP
 * namespace.
 */
using System;

namespace RallaVik.DMF.PnpCore.Domain.SP
{
    // ReSharper disable once InconsistentNaming
    public struct SpSiteColumnTypes
    {
        public const String Calculated = "Calculated";
        public const String Taxonomy = "TaxonomyFieldType";
        public const String TaxonomyMulti = "TaxonomyFieldTypeMulti";
    }
}
