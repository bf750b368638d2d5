using System;
using System.Collections.Generic;
using System.Linq;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>
    /// A key filter of a library's metadata navigation: a field and the value(s) chosen for it. The service adds
    /// the field and values GetKeyFilterFieldAndValues returns to the list query.
    /// </summary>
    [Serializable]
    public abstract class KeyFilterControlDefinition
    {
        /// <summary>
        /// The name the filter is known by (the field's title).
        /// </summary>
        public string Name { get; set; }

        public string DisplayName { get; set; }

        /// <summary>
        /// The field to filter and the chosen values; no choice gives a null field and no values.
        /// </summary>
        public abstract (miveRenField field, IList<string> values) GetKeyFilterFieldAndValues(IEnumerable<miveRenField> fields);

        /// <summary>
        /// The field whose internal name, else whose display name, is filterFieldKey (ignoring case); null if none.
        /// </summary>
        protected static miveRenField GetFieldByInternalOrDisplayName(IEnumerable<miveRenField> fields, string filterFieldKey)
        {
            var list = fields?.Where(f => f != null).ToList() ?? new List<miveRenField>();
            return list.FirstOrDefault(f => string.Equals(f.InternalName, filterFieldKey, StringComparison.OrdinalIgnoreCase))
                   ?? list.FirstOrDefault(f => string.Equals(f.DisplayName, filterFieldKey, StringComparison.OrdinalIgnoreCase));
        }
    }

    /// <summary>
    /// Key filter on the content type; ContentTypes maps the shown name to the value filtered on.
    /// </summary>
    [Serializable]
    public class ContentTypeKeyFilter : KeyFilterControlDefinition
    {
        public SerializableDictionary<string, string> ContentTypes { get; set; } = new SerializableDictionary<string, string>();
        public string SelectedContentType { get; set; }

        /// <summary>
        /// A content type id ("0x0101…") filters ContentTypeId, a name filters ContentType.
        /// </summary>
        public override (miveRenField field, IList<string> values) GetKeyFilterFieldAndValues(IEnumerable<miveRenField> fields)
        {
            if (string.IsNullOrEmpty(SelectedContentType)) return (null, new List<string>());
            var key = SelectedContentType.StartsWith("0x", StringComparison.OrdinalIgnoreCase) ? "ContentTypeId" : "ContentType";
            return (GetFieldByInternalOrDisplayName(fields, key), new List<string> { SelectedContentType });
        }
    }

    /// <summary>
    /// Key filter on a person column.
    /// </summary>
    [Serializable]
    public class UserFilter : KeyFilterControlDefinition
    {
        public string InternalName { get; set; }
        public List<string> SelectedUsers { get; set; } = new List<string>();

        public override (miveRenField field, IList<string> values) GetKeyFilterFieldAndValues(IEnumerable<miveRenField> fields) =>
            SelectedUsers.Any() ? (GetFieldByInternalOrDisplayName(fields, InternalName), SelectedUsers.ToList()) : (null, new List<string>());
    }

    /// <summary>
    /// Key filter on a managed-metadata column.
    /// </summary>
    [Serializable]
    public class TaxonomyKeyFilter : KeyFilterControlDefinition
    {
        public string InternalName { get; set; }
        public List<string> SelectedTerms { get; set; } = new List<string>();

        public override (miveRenField field, IList<string> values) GetKeyFilterFieldAndValues(IEnumerable<miveRenField> fields) =>
            SelectedTerms.Any() ? (GetFieldByInternalOrDisplayName(fields, InternalName), SelectedTerms.ToList()) : (null, new List<string>());
    }
}
