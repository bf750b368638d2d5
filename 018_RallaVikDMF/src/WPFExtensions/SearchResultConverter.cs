/*
 * Turns a search result field into display text, based on the type of the matching selected field
 * in the SearchFilter passed as the binding parameter. Convert finds that field by display name
 * and dispatches on its type. Taxonomy values are reduced to term labels, booleans become Yes or
 * No, ISO 8601 dates are shown in local time with current-culture patterns, sizes are formatted,
 * and calculated values are split into type and value. Other types first get keyword or user
 * handling by field name, then lose a leading "string;#" or "datetime;#" marker.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using DMFUtilities;
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Search;
using RallaVik.SharePoint.Types.Utilities;

namespace RallaVik.DMF.WPFExtensions
{
    public class SearchResultConverter : OneWayConverter
    {
        /// <summary>
        /// Length of a hyphenated GUID, 32 hex digits plus 4 hyphens; ToTermId takes this many
        /// characters from the end of a value.
        /// </summary>
        private const int TermIdLength = 36;
        /// <summary>
        /// Separates a type or ID from its value, as in "string;#Report".
        /// </summary>
        private const string FieldValueSeparator = ";#";
        /// <summary>
        /// Bounds every shared taxonomy regex. A match that runs longer throws
        /// RegexMatchTimeoutException, which Convert's catch turns into an empty string.
        /// </summary>
        private static readonly TimeSpan s_taxonomyRegexTimeout = TimeSpan.FromMilliseconds(100);

        /// <summary>
        /// Splits on runs of semicolons and control whitespace but not spaces, so "a;b\nc" gives
        /// three parts and "Term A" stays whole.
        /// </summary>
        private static readonly Regex s_taxonomyValueSeparatorRegex = new Regex(
            @"[;\t\n\v\f\r]+",
            RegexOptions.Compiled,
            s_taxonomyRegexTimeout);

        private static readonly Regex s_termIdRegex = new Regex(
            "^[0-9a-fA-F]{8}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{12}$",
            RegexOptions.Compiled,
            s_taxonomyRegexTimeout);

        /// <summary>
        /// Matches hierarchy level markers such as "L0" or "L12".
        /// </summary>
        private static readonly Regex s_hierarchyLevelRegex = new Regex(
            @"^L\d+$",
            RegexOptions.Compiled,
            s_taxonomyRegexTimeout);

        /// <summary>
        /// Digits only; used to find numeric item IDs that come before a "#"-marked part in picker
        /// text.
        /// </summary>
        private static readonly Regex s_wssIdRegex = new Regex(
            @"^\d+$",
            RegexOptions.Compiled,
            s_taxonomyRegexTimeout);

        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                var field = value as FileItemField;
                if (field == null)
                {
                    return string.Empty;
                }

                var mask = parameter as SearchFilter;
                if (mask == null)
                {
                    return string.Empty;
                }

                // DisplayValue is returned unchanged when the field has no name or no selected
                // field carries its display name.
                var result = field.DisplayValue;
                var fieldName = field.Name;

                if (string.IsNullOrEmpty(fieldName))
                {
                    return result;
                }

                // The name comparison is ordinal and case-sensitive.
                var searchField = mask.Mask.SelectedFields.FirstOrDefault(f => fieldName.Equals(f.Value?.DisplayName))
                    .Value;
                if (searchField == null)
                {
                    return result;
                }

                return Convert(field, searchField);
            }
            catch (Exception e)
            {
                Trace.WriteWarning(e.ToString());
                return string.Empty;
            }
        }

        private static string Convert(FileItemField field, SearchSelectField searchField)
        {
            var actualValue = field.DisplayValue;
            switch (searchField.Type.ToUpperInvariant())
            {
                case "RAW":
                    return actualValue;
                case "TAXONOMY":
                case "TAXONOMYMULTI":
                    return ConvertTaxonomySearchResult(actualValue);
                case "TAXONOMYPICKER":
                    return ConvertTaxonomyPickerSearchResult(actualValue);
                case "BOOLEAN":
                    return ConvertBoolean(actualValue);
                case "CALCULATED":
                    return ConvertCalculated(actualValue);
                case "DATE":
                    return ConvertDateTimeValue(field, dateOnly: true);
                case "DATETIME":
                    // DATETIME fields drop the time when their display format is "DateOnly" in any
                    // case.
                    return ConvertDateTimeValue(field, field.DisplayFormat.ToUpperInvariant() == "DATEONLY");
                case "SIZE":
                    return ConvertSizeValue(actualValue);
                default:
                    // Keyword and user fields are recognised by search field name, and their
                    // converted value is returned even when it is unchanged.
                    if (IsSpecificSearchResultField(searchField.Name, actualValue, out var result))
                    {
                        return result;
                    }

                    // Strip the type prefix (e.g. "string;#") when no case above applied — otherwise the display falls through and shows the raw prefix.
                    if (IsTypePrefixedValue(actualValue, out var stripped))
                    {
                        return stripped;
                    }

                    return actualValue;
            }
        }

        /// <summary>
        /// Blank or non-numeric text, parsed with the current culture, is shown as it came.
        /// </summary>
        private static string ConvertSizeValue(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                return value;
            }

            if (!double.TryParse(value, out var bytes))
            {
                return value;
            }

            return FileUtils.FormatFileSize(bytes);
        }

        private static string ConvertEnterpriseKeywordResult(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                return value;
            }

            // Double newlines become separators, and exactly one trailing ';' is ensured, because
            // the first pattern needs a ';' after the last label. If neither pattern matches, this
            // normalised string is returned.
            var sb = value.Replace("\n\n", ";").TrimEnd(';') + ";";
            // Matches two different keyword formats:
            // 1. GP0|#7389bb15-b9a1-40f6-80cf-a982a0764368;L0|#076d450f81d245a4ae8df26520353a01-dd6c8548-0567-42ca-94d5-fa1d1b1a7759|Keyword Three;
            // 2. 93;#L0|#0c88f1514ed24bc8b74f67f470598e19-21350a6d-8f92-4c88-807f-abe09ca7bb32|Test Keyword;#32|80b1db4e-90ea-48a8-86f9-cc2f370b1b74
            var matchRegex = new Regex(@"GP0\|#[0-9A-Za-z\-]{30,40};L0\|#[0-9A-Za-z\-]{30,}\|(.*?);");
            var matches = matchRegex.Matches(sb);

            if (matches.Count <= 0)
            {
                // The second format is tried only when the first finds nothing.
                var matchRegex2 = new Regex(@"[\d]+;#(?:L\d+\|#[a-zA-Z\d-]{30,}\|)?(.*?)(?:;#\d+)?\|[a-zA-Z\d-]{30,40}");
                matches = matchRegex2.Matches(sb);
                if (matches.Count <= 0)
                {
                    return sb;
                }
            }

            var values = new List<string>();
            foreach (var match in matches)
            {
                var groups = ((Match) match).Groups;
                // Each pattern has one capture group, so groups holds the whole match and the
                // label; labels are joined with "; ".
                if (groups.Count == 2)
                {
                    values.Add(groups[1].Value);
                }
            }

            return string.Join("; ", values);
        }

        /// <summary>
        /// Used for calculated datetime values; text that is not ISO 8601 is returned unchanged.
        /// </summary>
        private static string ConvertDateValueFromFilterMaskLocation(string actualValue)
        {
            if (DateTimeUtility.TryParseISO8601String(actualValue, out var dateTime))
            {
                actualValue = dateTime
                    .ToLocalTime()
                    .ToString(
                        CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern + " " +
                        CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern,
                        CultureInfo.CurrentCulture.DateTimeFormat);
            }

            return actualValue;
        }

        // Date values may carry a type prefix ("string;#" or "datetime;#"),
        // so the prefix is stripped before parsing the ISO value.
        private static string ConvertDateTimeValue(FileItemField field, bool dateOnly)
        {
            // Parses the raw Value rather than DisplayValue, and falls back to DisplayValue when
            // Value is blank or cannot be parsed.
            var value = field.Value;
            if (string.IsNullOrWhiteSpace(value))
            {
                return field.DisplayValue;
            }

            if (!DateTimeUtility.TryParseISO8601String(NormalizeDateTimeFieldValue(value), out var dateTime))
            {
                return field.DisplayValue;
            }

            var culture = CultureInfo.CurrentCulture.DateTimeFormat;
            var pattern = dateOnly
                ? culture.ShortDatePattern
                : culture.ShortDatePattern + " " + culture.ShortTimePattern;

            return dateTime.ToLocalTime().ToString(pattern, culture);
        }

        private static string NormalizeDateTimeFieldValue(string value)
        {
            string[] legacyPrefixes =
            {
                "string;#",
                "datetime;#"
            };

            foreach (var prefix in legacyPrefixes)
            {
                // Only a case-sensitive prefix at position 0 counts, and at most one prefix is
                // removed.
                if (value.IndexOf(prefix, StringComparison.Ordinal) == 0)
                {
                    return value.Substring(prefix.Length);
                }
            }

            return value;
        }

        /// <summary>
        /// Keeps the text before each "|"; for example, "Term A|id1;#Term B|id2" gives "Term A;
        /// Term B". Text without ";#" is returned unchanged. Entries with no "|", or with "|"
        /// first, are dropped, so if none qualifies the result is an empty string.
        /// </summary>
        private static string ConvertTaxonomySearchResult(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                return value;
            }

            if (!value.Contains(";#"))
            {
                return value;
            }

            var taxonomyTerms = value.Split(new[] {";#"}, StringSplitOptions.RemoveEmptyEntries);

            List<string> labels = new List<string>();
            foreach (var taxonomyTerm in taxonomyTerms)
            {
                var idx = taxonomyTerm.IndexOf("|", StringComparison.Ordinal);
                if (idx > 0)
                {
                    labels.Add(taxonomyTerm.Substring(0, idx));
                }
            }

            return string.Join("; ", labels);
        }

        private static string ConvertTaxonomyPickerSearchResult(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                return value;
            }

            // Three readings are tried in order, each only if the earlier one found no labels; if
            // none finds any, the original value is returned.
            var values = s_taxonomyValueSeparatorRegex.Split(value);
            var labels = ParseTaxonomyHierarchyValues(values);
            if (labels.Count == 0)
            {
                labels = ParseTaxonomyLabelValues(values);
            }

            if (labels.Count == 0)
            {
                labels = ParseTaxonomyTextValues(values);
            }

            return labels.Count == 0 ? value : string.Join("; ", labels);
        }

        private static List<string> ParseTaxonomyHierarchyValues(IEnumerable<string> values)
        {
            var labels = new List<string>();
            var termIds = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            foreach (var taxonomyValue in values)
            {
                var parts = taxonomyValue.Split('|');
                // Reads "L<n>|<text ending in a term GUID>|Label" entries.
                if (parts.Length == 3 && s_hierarchyLevelRegex.IsMatch(parts[0]))
                {
                    var termId = ToTermId(parts[1]);
                    if (termId is not null)
                    {
                        AddTaxonomyLabel(labels, termIds, parts[2], termId);
                    }
                }
            }

            return labels;
        }

        private static List<string> ParseTaxonomyLabelValues(IEnumerable<string> values)
        {
            var labels = new List<string>();
            var termIds = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            foreach (var taxonomyValue in values)
            {
                var parts = taxonomyValue.Split('|');
                // Reads "Label|<text ending in a term GUID>" entries; a second part starting with
                // "#" is skipped, and a leading "#" on the label is removed.
                if (parts.Length == 2 && !parts[1].StartsWith("#", StringComparison.Ordinal))
                {
                    var termId = ToTermId(parts[1]);
                    if (termId is not null)
                    {
                        AddTaxonomyLabel(labels, termIds, RemoveWssIdMarker(parts[0]), termId);
                    }
                }
            }

            return labels;
        }

        private static List<string> ParseTaxonomyTextValues(IReadOnlyList<string> values)
        {
            var labels = new List<string>();

            for (var index = 0; index < values.Count; index++)
            {
                var value = RemoveWssIdMarker(values[index]);
                // A numeric part followed by a "#"-marked part is treated as an item ID and
                // skipped. For example, "12;#Finance" splits into "12" and "#Finance" and gives
                // "Finance". Labels are de-duplicated case-sensitively.
                if (s_wssIdRegex.IsMatch(value) && index + 1 < values.Count &&
                    values[index + 1].StartsWith("#", StringComparison.Ordinal))
                {
                    continue;
                }

                var label = value.Trim();
                if (label.Length > 0 && !labels.Contains(label))
                {
                    labels.Add(label);
                }
            }

            return labels;
        }

        private static void AddTaxonomyLabel(List<string> labels, ISet<string> termIds, string label, string termId)
        {
            label = label.Trim();
            // The first non-blank label for a term wins. A blank label is dropped without
            // recording its term ID, because the && stops before Add runs.
            if (label.Length > 0 && termIds.Add(termId))
            {
                labels.Add(label);
            }
        }

        private static string ToTermId(string value)
        {
            // Only the last 36 characters are checked, so text ending in "-<GUID>" yields the
            // GUID; shorter or non-GUID endings give null.
            if (value.Length < TermIdLength)
            {
                return null;
            }

            var termId = value.Substring(value.Length - TermIdLength);
            return s_termIdRegex.IsMatch(termId) ? termId : null;
        }

        private static string RemoveWssIdMarker(string value)
        {
            return value.StartsWith("#", StringComparison.Ordinal) ? value.Substring(1) : value;
        }

        private static string ConvertBoolean(string value)
        {
            value = value?.Trim();
            if (string.IsNullOrWhiteSpace(value))
            {
                return value;
            }

            // "True" or "1" gives Yes and "False" or "0" gives No, in any case.
            if (value.Equals("True", StringComparison.OrdinalIgnoreCase) ||
                value.Equals("1", StringComparison.OrdinalIgnoreCase))
            {
                return "Yes";
            }

            if (value.Equals("False", StringComparison.OrdinalIgnoreCase) ||
                value.Equals("0", StringComparison.OrdinalIgnoreCase))
            {
                return "No";
            }

            // Otherwise the text after the first "#" is retried; for example, "boolean;#1" splits
            // into "boolean;" and "1" and gives "Yes". That piece contains no "#", so this
            // recurses at most once. Unrecognised text is returned trimmed.
            var valueParts = value.Split(new[] {"#"}, StringSplitOptions.RemoveEmptyEntries);
            if (valueParts.Length > 1)
            {
                return ConvertBoolean(valueParts[1]);
            }

            return value;
        }

        private static string ConvertCalculated(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                return value;
            }

            var separatorIndex = value.IndexOf(FieldValueSeparator, StringComparison.OrdinalIgnoreCase);
            // The separator needs at least one character before it and after it; for example,
            // ";#x" or "string;#" gives an empty string. "boolean;#0" gives type BOOLEAN and value
            // "0", shown as "No".
            if (separatorIndex <= 0 || separatorIndex + FieldValueSeparator.Length >= value.Length)
            {
                return string.Empty;
            }

            var type = value.Substring(0, separatorIndex).ToUpperInvariant();
            var actualValue = value.Substring(separatorIndex + FieldValueSeparator.Length);
            switch (type)
            {
                case "DATETIME":
                    return ConvertDateValueFromFilterMaskLocation(actualValue);
                case "BOOLEAN":
                    return ConvertBoolean(actualValue);
                default:
                    return actualValue;
            }
        }

        private static bool IsSpecificSearchResultField(string fieldName, string value, out string resultValue)
        {
            resultValue = value;
            // Field names are matched case-sensitively; a true result means the converted value is
            // used even if it equals the input.
            switch (fieldName)
            {
                case "owstaxIdTaxKeyword":
                    resultValue = ConvertEnterpriseKeywordResult(value);
                    return true;
                case "ModifiedById":
                case "EditorOWSUSER":
                case "AuthorOWSUSER":
                    resultValue = ConvertManagedUserField(value);
                    return true;
                default:
                    return false;
            }
        }

        private static string ConvertManagedUserField(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                return value;
            }

            // "x|Name" gives "Name" trimmed. Text with no "|", or with a blank part after it,
            // gives the part before the first "|".
            var values = value.Split(new[] { "|" }, StringSplitOptions.None);
            if (values.Length < 2)
            {
                return values[0];
            }

            if (string.IsNullOrWhiteSpace(values[1]))
            {
                return values[0];
            }

            return values[1].Trim();
        }

        private static bool IsTypePrefixedValue(string value, out string resultValue)
        {
            resultValue = value;
            var knownTypeMarkers = new List<string>
            {
                "string",
                "datetime"
            };

            foreach (var typeMarker in knownTypeMarkers)
            {
                string prefix = typeMarker + FieldValueSeparator;

                // Ignores case and needs text after the marker, so "STRING;#abc" gives "abc" while
                // "string;#" alone stays as it is.
                if (value.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) &&
                    value.Length > prefix.Length)
                {
                    resultValue = value.Substring(prefix.Length);
                    return true;
                }
            }

            return false;
        }
    }
}
