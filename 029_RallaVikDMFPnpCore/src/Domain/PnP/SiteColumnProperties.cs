/*
 * Holds the property name used for a calculated column's formula.
 */
using System;

namespace RallaVik.DMF.PnpCore.Domain.PnP
{
    public struct SiteColumnProperties
    {
        public const String Formula = "Formula";
    }
}
