/*
 * Immutable snapshot of a CSOM field's id, names, type string and schema XML, all copied in the
 * constructor. Helpers classify the field by exact type-string comparisons or by plain-text
 * searches of the schema, and every schema check returns false when the schema is blank.
 * Upper-cased id and name strings serve as keys for lookups that ignore case.
 */
using System;
using Microsoft.SharePoint.Client;
using System.Text.RegularExpressions;

namespace RallaVik.DMF.PnpCore.Domain.Csom
{
    public class CsomField
    {
        public Guid Id { get; }
        public string IdStringValue => Id.ToString();
        /// <summary>
        /// Guid.ToString gives lower-case hex, so this upper-cases it to match ids written in
        /// either case.
        /// </summary>
        public string IdStringValueHashCode => IdStringValue.ToUpper();
        public string InternalName { get; }
        /// <summary>
        /// InternalName must be non-null, or ToUpper throws.
        /// </summary>
        public string InternalNameHashCode => InternalName.ToUpper();
        public string Title { get; }

        public bool IsTypeCalculated()
        {
            // This is an exact match that ignores case, so "calculated" matches but "CalculatedX"
            // does not; a blank type string short-circuits to false.
            return HasTypeAsString && TypeAsString.Equals("Calculated", StringComparison.OrdinalIgnoreCase);
        }

        public bool IsTypeTaxonomySingle()
        {
            return HasTypeAsString && TypeAsString.Equals("TaxonomyFieldType", StringComparison.OrdinalIgnoreCase);
        }

        public bool IsTypeTaxonomyMulti()
        {
            // Being an exact match, TaxonomyFieldType never matches here, and
            // TaxonomyFieldTypeMulti never matches the single check.
            return HasTypeAsString && TypeAsString.Equals("TaxonomyFieldTypeMulti", StringComparison.OrdinalIgnoreCase);
        }

        public bool HasTypeAsString => !string.IsNullOrWhiteSpace(TypeAsString);
        public string TypeAsString { get; }

        /// <summary>
        /// A field counts as RallaVik if any attribute value starts with "mv" (case-sensitive) or
        /// the text "RallaVik" appears anywhere in any case.
        /// </summary>
        public bool IsRallaVik()
        {
            if (!HasSchemaXml) return false;

            // The match is case-sensitive and works on any attribute name ending in Name, so
            // InternalName="mvLevel" matches but Name="MvLevel" does not.
            var matchesPrameter = Regex.Matches(SchemaXml, "Name=\"mv", RegexOptions.None, TimeSpan.FromMilliseconds(500)).Count > 0;
            var matchesSourceAttribute = Regex.Matches(SchemaXml, "RallaVik", RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(500)).Count > 0;

            return (matchesPrameter || matchesSourceAttribute);
        }

        public bool IsHidden()
        {
            if (!HasSchemaXml) return false;

            // Ignoring case, Hidden="true" matches, but spacing such as Hidden = "TRUE" does not;
            // membership of the _Hidden group also counts as hidden.
            var matchesHidden = Regex.Matches(SchemaXml, "Hidden=\"TRUE\"", RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(500)).Count > 0;
            var matchesGroupHidden = Regex.Matches(SchemaXml, "Group=\"_Hidden\"", RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(500)).Count > 0;
                   
            return (matchesHidden || matchesGroupHidden);
        }

        public bool IsSealed()
        {
            if (!HasSchemaXml) return false;

            var matchesSealed = Regex.Matches(SchemaXml, "Sealed=\"TRUE\"", RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(500)).Count > 0;
                   
            return matchesSealed;
        }

        public bool HasSchemaXml => !string.IsNullOrWhiteSpace(SchemaXml);
        public string SchemaXml { get; }

        /// <summary>
        /// The field's properties must already be loaded, because CSOM throws when code reads a
        /// property that was not loaded.
        /// </summary>
        public CsomField(Field field)
        {
            Id = field.Id;
            InternalName = field.InternalName;
            Title = field.Title;
            TypeAsString = field.TypeAsString;
            SchemaXml = field.SchemaXml;
        }

        public string ToStringForLogging()
        {
            // The full schema XML goes into the log text, which can make entries long.
            return $"ID='{IdStringValue}';InternalName='{InternalName}';SchemaXml='{SchemaXml}'";
        }
    }
}
