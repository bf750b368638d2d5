/*
 * Field type names for calculated columns and single or multi-value taxonomy columns; the values
 * match SpSiteColumnTypes.
 */
using System;

namespace RallaVik.DMF.PnpCore.Domain.PnP
{
    // ReSharper disable once InconsistentNaming
    public struct SiteColumnTypes
    {
        public const String Calculated = "Calculated";
        public const String Taxonomy = "TaxonomyFieldType";
        public const String TaxonomyMulti = "TaxonomyFieldTypeMulti";
    }
}
