/*
 * Settings for one content type: a list of field internal names, a few switches, and five
 * string-keyed filter dictionaries, only two of which compare keys case-insensitively.
 */
using System;
using System.Collections.Generic;
namespace RallaVik.DMF.CommandExtensions.MapFolderNameToFieldValue {
    public class ContentTypeMap {
        private List<string> _fieldInternalNames;

        public bool Disabled { get; set; }

        public string ContentTypeName { get; set; }

        public List<string> FieldInternalNames {
            // Lazily creates an empty list on first read, so callers can add to it without a null
            // check.
            get => _fieldInternalNames ?? (_fieldInternalNames = new List<string>());
            // Assigning null stores a fresh empty list instead, keeping the property non-null.
            set => _fieldInternalNames = value ?? new List<string>();
        }

        /// <summary>
        /// Container, parent and list filters use the default case-sensitive comparer, so keys
        /// differing only in case are separate entries.
        /// </summary>
        public Dictionary<string, bool> ContainerFilters { get; } = new Dictionary<string, bool>();

        public Dictionary<string, bool> ContainerParentFilters { get; } = new Dictionary<string, bool>();

        public Dictionary<string, bool> ListFilters { get; } = new Dictionary<string, bool>();

        public Dictionary<string, bool> SiteFilters { get; } = new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase);

        public Dictionary<string, bool> HostFilters { get; } = new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase);

        public bool IgnoreCase { get; set; }

        /// <summary>
        /// Becomes true as soon as any entry is added to ContainerParentFilters; no separate flag
        /// is stored.
        /// </summary>
        public bool IsMapSubFolder => ContainerParentFilters.Count != 0;

        public bool EnableFallbackPathValue { get; set; }
    }
}
