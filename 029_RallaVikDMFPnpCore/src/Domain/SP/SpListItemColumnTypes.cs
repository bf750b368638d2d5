/*
 * Upper-case names for list item column types: boolean, choice, currency, date, text, taxonomy and
 * user. Each value is its member name in capitals.
 */
using System;

namespace RallaVik.DMF.PnpCore.Domain.SP
{
    // ReSharper disable once InconsistentNaming
    public struct SpListItemColumnTypes
    {
        public const String Boolean = "BOOLEAN";
        public const String Choice = "CHOICE";
        public const String Currency = "CURRENCY";
        public const String Date = "DATE";
        public const String Text = "TEXT";
        public const String Taxonomy = "TAXONOMY";
        public const String User = "USER";
    }
}
