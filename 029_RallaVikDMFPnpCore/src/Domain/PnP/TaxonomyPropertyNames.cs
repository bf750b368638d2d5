/*
 * The property name under which a taxonomy column stores its term set id.
 */
using System;

namespace RallaVik.DMF.PnpCore.Domain.PnP
{
    public struct TaxonomyPropertyNames
    {
        public const String TermSetId = "TermSetId";
    }
}
