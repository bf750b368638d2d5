/*
 * Turns the raw values of a rendered list item into strings according to the field's type, giving
 * a value and, for some types, a separate display value. TryGetFieldStringValue chooses a strategy
 * per type and adjusts the field key by adding or stripping suffixes such as '.value', '.' or
 * '.desc'. It then calls the private helpers, which read the item by key and fall back to a typed
 * conversion when the stored object is not a string. Multi-valued lookup, user, taxonomy and
 * choice values are joined with ';#' through ItemLookupValue.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace RallaVik.DMF.ServiceTypes.Rest.Rldas {
    public static class ItemValues {
        /// <summary>
        /// Returns true when a value was found, and value is empty on every false path.
        /// displayValue starts empty and only the number, currency, date and URL branches write it.
        /// </summary>
        public static bool TryGetFieldStringValue(string fieldType, string fieldName, ListItem item,
            out string value, out string displayValue) {
            displayValue = string.Empty;
            try {
                switch (fieldType) {
                    case "Boolean":
                        var rsuffix = ".value";
                        // A name given as 'Flag.value' is cut back to 'Flag', so the rendered
                        // lookup below does not ask for 'Flag.value.value'.
                        fieldName = fieldName.EndsWith(rsuffix)
                            ? fieldName.Remove(fieldName.LastIndexOf(rsuffix, StringComparison.Ordinal))
                            : fieldName;
                        // Tries 'Flag.value' first and, if that key is missing or not a string,
                        // the bare 'Flag'.
                        return TryGetRenderedStringValue(fieldName, rsuffix, item, out value);
                    case "Number":
                    case "Currency":
                        // All trailing dots are removed, so 'Amount..' becomes 'Amount' and the
                        // '.' suffix below is added exactly once: 'Amount.' is tried first, then
                        // 'Amount'.
                        fieldName = fieldName.TrimEnd('.');
                        if (TryGetRenderedStringValue(fieldName, ".", item, out value)) {
                            // The display value comes from the bare key and its success flag is
                            // discarded, so a missing raw value still leaves the call true.
                            _ = TryGetStringValue(fieldType, fieldName, item, out displayValue);
                            return true;
                        }
                        value = string.Empty;
                        return false;
                    case "DateTime":
                        // Names already ending in '.groupdisp', '.' or '.FriendlyDisplay' are
                        // kept, and any other name gets a trailing dot, e.g. 'Modified' becomes
                        // 'Modified.'.
                        var dateFieldName = fieldName.EndsWith(".groupdisp") ||
                                            fieldName.EndsWith(".") || fieldName.EndsWith(".FriendlyDisplay")
                            ? fieldName
                            : fieldName + ".";
                        if (TryGetObjectStringValue(fieldType, dateFieldName, item, out value)) {
                            // displayValue is read with the name as passed in, not with the dotted
                            // one.
                            _ = TryGetObjectStringValue(fieldType, fieldName, item, out displayValue);
                            return true;
                        }
                       
                        // The fallback drops everything from the last dot, so 'Modified.' and
                        // 'Modified.FriendlyDisplay' both give 'Modified'. ldx must be above zero,
                        // so a name whose only dot is its first character is never cut to an empty
                        // key.
                        var ldx = dateFieldName.LastIndexOf(".", StringComparison.Ordinal);
                        if (ldx > 0) {
                            return TryGetObjectStringValue(fieldType, dateFieldName.Substring(0, ldx), item,
                                out value);
                        }

                        value = string.Empty;
                        return false;
                    case "URL":
                        if (TryGetUrlFieldValues(fieldType, fieldName, item, out value, out displayValue))
                            return true;
                        value = string.Empty;
                        return false;
                    case "Lookup":
                    case "Taxonomy":
                    case "User":
                    case "UserMulti":
                    case "LookupMulti":
                    case "MultiChoice":
                    case "TaxonomyMulti":
                    case "TaxonomyFieldType":
                    case "TaxonomyFieldTypeMulti":
                        // These types are joined from typed collection values when the stored
                        // object is not already a string.
                        if (TryGetObjectStringValue(fieldType, fieldName, item, out value))
                            return true;
                        value = string.Empty;
                        return false;
                    case "Computed":
                        // LinkTitle and DocIcon are remapped to other keys, and any other computed
                        // name is read as a plain string.
                        if (TryGetComputedValue(fieldType, fieldName, item, out value))
                            return true;
                        value = string.Empty;
                        return false;
                    case "FileRef":
                        if (TryGetStringValue(fieldType, fieldName, item, out value))
                            return true;
                        value = string.Empty;
                        return false;
                    default:
                        if (TryGetStringValue(fieldType, fieldName, item, out value)) {
                            // Only this default branch HTML-decodes, e.g. '&amp;' becomes '&'.
                            value = System.Web.HttpUtility.HtmlDecode(value);
                            return true;
                        }

                        value = string.Empty;
                        return false;
                }
            }
            catch (Exception) {
                value = string.Empty;
                return false;
            }
        }

        /// <summary>
        /// Reads the URL from the field itself and its description from '&lt;name&gt;.desc'. When
        /// no description string exists, the URL doubles as the display text.
        /// </summary>
        private static bool TryGetUrlFieldValues(string fieldType, string fieldName, ListItem item, out string value,
            out string displayValue) {
            if (TryGetObjectStringValue(fieldType, fieldName, item, out value)) {
                if (!TryGetObjectStringValue(fieldType, fieldName + ".desc", item, out displayValue)) {
                    displayValue = value;
                }

                return true;
            }

            value = string.Empty;
            displayValue = string.Empty;
            return false;
        }

        /// <summary>
        /// Missing and null values both fail. A string is returned as it is, and anything else goes
        /// to the typed conversion for the field type.
        /// </summary>
        private static bool TryGetObjectStringValue(string fieldType, string fieldName, ListItem item, out string value) {
            if (!item.TryGetValue(fieldName, out var valObj)) {
                value = string.Empty;
                return false;
            }
            if (valObj == null) {
                value = string.Empty;
                return false;
            }

            if (valObj is string s) {
                value = s;
                return true;
            }

            return TryGetObjectStringValue(fieldType, fieldName, item, valObj, out value);
        }

        /// <summary>
        /// Converts a stored object that is not a string, choosing by field type. A date is
        /// formatted as year-month-dayTHH:mm:ss followed by a literal Z, and the cast throws when
        /// the object is not a DateTime. The collection types ignore valObj, re-read the item's
        /// collection values and succeed even when the joined result is empty. Any other type
        /// fails.
        /// </summary>
        private static bool TryGetObjectStringValue(string fieldType, string fieldName, ListItem item, object valObj, out string value) {
            switch (fieldType) {
                case "DateTime":
                    var dt = (DateTime)valObj;
                    value = dt.ToString("yyyy-MM-ddTHH:mm:ssZ");
                    return true;
                case "User":
                case "UserMulti":

                    value = GetViewFieldCollectionValues<UserValue>(item, fieldName);
                    return true;
                case "Lookup":
                case "LookupMulti":
                    value = GetViewFieldCollectionValues<LookupValue>(item, fieldName);
                    return true;
                case "Taxonomy":
                case "TaxonomyMulti":
                case "TaxonomyFieldType":
                case "TaxonomyFieldTypeMulti":
                    value = GetViewFieldCollectionValues<TaxonomyValue>(item, fieldName);
                    return true;
                case "MultiChoice":
                    value = GetViewFieldCollectionValues(item, fieldName);
                    return true;
                default:
                    value = string.Empty;
                    return false;
            }
        }

        /// <summary>
        /// Joins each entry's Value with the separator of the first entry, ';#'. For example,
        /// lookups (3,'Alpha') and (7,'Beta') give '3;#Alpha;#7;#Beta'. A failed read or an empty
        /// collection gives an empty string.
        /// </summary>
        private static string GetViewFieldCollectionValues<T>(ListItem item, string key) where T : ItemLookupValue {
            if (!item.TryGetCollectionValues<T>(key, out var values) || !values.Any())
                return string.Empty;
            var separator = values.First().Separator;
            var sa = values.Select(v => v.Value).ToList();
            return string.Join(separator, sa);
        }

        /// <summary>
        /// Appends ';#' after each choice and then trims the tail, so ['Red','Blue'] becomes
        /// 'Red;#Blue;#' and then 'Red;#Blue'. A failed read or no choices gives an empty string.
        /// </summary>
        private static string GetViewFieldCollectionValues(ListItem item, string key) {
            if (item.TryGetCollectionValues<string>(key, out var values) && values.Count > 0) {
                var sb = new StringBuilder();
                foreach (var v in values) {
                    sb.Append($"{v}" + ";#");
                }

                return sb.ToString().TrimEnd('#').TrimEnd(';');
            }

            return string.Empty;
        }

        /// <summary>
        /// LinkTitle is read from the Title key. DocIcon is read from 'File_x0020_Type' with an
        /// empty suffix, so there is no fallback key, and the result is lowercased, e.g. 'DOCX'
        /// becomes 'docx'.
        /// </summary>
        private static bool TryGetComputedValue(string fieldType, string fieldName, ListItem item, out string value) {
            switch (fieldName) {
                case "LinkTitle":
                    return TryGetStringValue(fieldType, "Title", item, out value);
                case "DocIcon":
                    if (TryGetRenderedStringValue("File_x0020_Type", string.Empty, item, out value)) {
                        value = value?.ToLowerInvariant() ?? string.Empty;
                        return true;
                    }

                    value = string.Empty;
                    return false;
            }

            return TryGetStringValue(fieldType, fieldName, item, out value);
        }

        /// <summary>
        /// Works like the three-argument object lookup but without the null check, so a stored null
        /// is passed on to the typed conversion.
        /// </summary>
        private static bool TryGetStringValue(string fieldType, string fieldName, ListItem item, out string value) {
            if (!item.TryGetValue(fieldName, out var valObj)) {
                value = string.Empty;
                return false;
            }
            if (valObj is string s) {
                value = s;
                return true;
            }

            return TryGetObjectStringValue(fieldType, fieldName, item, valObj, out value);
        }

        /// <summary>
        /// Prefers the key with the render suffix appended and falls back to the bare key only when
        /// the suffix is not blank. In both lookups a value that is not a string counts as missing.
        /// </summary>
        private static bool TryGetRenderedStringValue(string fieldName, string renderSuffix, ListItem item, out string value) {
            if (item.TryGetValue(fieldName + renderSuffix, out var oval) && oval is string ovalue) {
                value = ovalue;
                return true;
            }

            if (string.IsNullOrWhiteSpace(renderSuffix)) {
                value = string.Empty;
                return false;
            }

            if (item.TryGetValue(fieldName, out var displayObj) && displayObj is string displayVal) {
                value = displayVal;
                return true;
            }

            value = string.Empty;
            return false;
        }
    }

    /// <summary>
    /// Base for typed collection entries, whose subclasses supply Id and Title.
    /// </summary>
    public abstract class ItemLookupValue {
        protected abstract int Id { get; }

        protected abstract string Title { get; }

        /// <summary>
        /// A blank title gives an empty string and a negative Id gives just the title; otherwise
        /// the result is 'Id;#Title', e.g. 5 and 'Oslo' give '5;#Oslo'.
        /// </summary>
        public string Value => string.IsNullOrWhiteSpace(Title) ? string.Empty : Id < 0 ? Title : $"{Id};#{Title}";

        /// <summary>
        /// Fixed separator that GetViewFieldCollectionValues uses to join entries.
        /// </summary>
        public string Separator => ";#";
    }

    /// <summary>
    /// Lookup entry whose lookupId and lookupValue become Id and Title.
    /// </summary>
    public class LookupValue : ItemLookupValue {
        public bool isSecretFieldValue { get; set; }

        public int lookupId { get; set; }

        public string lookupValue { get; set; }

        protected override int Id => lookupId;

        protected override string Title => lookupValue;
    }
}
