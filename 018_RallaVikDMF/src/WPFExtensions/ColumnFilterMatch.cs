/*
 * Sorts column field-type names, ignoring case, into text, comparison and boolean groups, and
 * turns a match type into a query operator name. A caller can first check a type with
 * IsSupportedFieldType. It can then pick a default with GetDefaultMatchType and pass the chosen
 * match type to GetCamlOperator.
 */
using System;
using System.Collections.Generic;

namespace RallaVik.DMF.WPFExtensions
{
    public static class ColumnFilterMatch
    {
        /// <summary>
        /// The ignore-case comparer means "note" and "NOTE" both match "Note".
        /// </summary>
        private static readonly HashSet<string> s_textFieldTypes = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "Text",
            "Note",
            "Choice",
            "MultiChoice",
            "Computed",
            "User",
            "UserMulti",
            "Lookup",
            "LookupMulti",
            "Taxonomy",
            "TaxonomyMulti",
            "TaxonomyFieldType",
            "TaxonomyFieldTypeMulti"
        };

        /// <summary>
        /// IsComparisonFieldType reports membership in this set. "Boolean" is in neither set and is
        /// tested on its own.
        /// </summary>
        private static readonly HashSet<string> s_comparisonFieldTypes = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "DateTime",
            "Number",
            "Currency",
            "Integer",
        };

        /// <summary>
        /// Null or empty names are rejected before any lookup. "Boolean" counts as supported even
        /// though neither set holds it.
        /// </summary>
        public static bool IsSupportedFieldType(string fieldType)
            => !string.IsNullOrEmpty(fieldType) &&
               (s_textFieldTypes.Contains(fieldType) ||
                s_comparisonFieldTypes.Contains(fieldType) ||
                IsBooleanFieldType(fieldType));

        public static bool IsComparisonFieldType(string fieldType)
            => !string.IsNullOrEmpty(fieldType) && s_comparisonFieldTypes.Contains(fieldType);

        public static bool IsBooleanFieldType(string fieldType)
            => string.Equals(fieldType, "Boolean", StringComparison.OrdinalIgnoreCase);

        /// <summary>
        /// Non-text fields, boolean ones included, default to Equal.
        /// </summary>
        public static ColumnFilterMatchType GetDefaultMatchType(bool isTextField)
            => isTextField ? ColumnFilterMatchType.Contains : ColumnFilterMatchType.Equal;

        /// <summary>
        /// Contains and any value not listed fall to the discard arm, so an undefined enum value
        /// yields "Contains" instead of throwing.
        /// </summary>
        public static string GetCamlOperator(ColumnFilterMatchType matchType)
            => matchType switch
            {
                ColumnFilterMatchType.Equal => "Eq",
                ColumnFilterMatchType.BeginsWith => "BeginsWith",
                ColumnFilterMatchType.NotEqual => "Neq",
                ColumnFilterMatchType.LessThan => "Lt",
                ColumnFilterMatchType.LessThanOrEqual => "Leq",
                ColumnFilterMatchType.GreaterThan => "Gt",
                ColumnFilterMatchType.GreaterThanOrEqual => "Geq",
                _ => "Contains",
            };
    }
}
