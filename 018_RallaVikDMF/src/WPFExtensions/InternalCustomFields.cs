using System;
using System.Collections.Generic;
using System.Linq;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Columns DMF adds to a library view that are not fields of the list ("DmfCustom" columns):
    /// "FoundIn", the folder an item lies in (flat views), backed by the list field FileDirRef.
    /// </summary>
    public static class InternalCustomFields
    {
        private static readonly Dictionary<string, (string InternalName, Func<string> Title)> s_fields =
            new Dictionary<string, (string, Func<string>)>(StringComparer.OrdinalIgnoreCase)
            {
                { "FoundIn", ("FileDirRef", () => DMFUtilities.DMFLanguageCentre._CustomFieldTitleFoundIn()) }
            };

        public static bool IsFieldCustom(string fieldName)
        {
            return fieldName != null && (s_fields.ContainsKey(fieldName) || s_fields.Values.Any(f => f.Title() == fieldName));
        }

        /// <summary>
        /// The list field behind a custom column (by its name or title); other names are returned as they are.
        /// </summary>
        public static string GetInternalName(string fieldName)
        {
            if (fieldName == null) return null;
            if (s_fields.TryGetValue(fieldName, out var field)) return field.InternalName;
            return s_fields.Values.FirstOrDefault(f => f.Title() == fieldName).InternalName ?? fieldName;
        }

        /// <summary>
        /// The localised column title of a custom column; other names are returned as they are.
        /// </summary>
        public static string GetFieldTitle(string fieldName)
        {
            return fieldName != null && s_fields.TryGetValue(fieldName, out var field) ? field.Title() : fieldName;
        }
    }
}
