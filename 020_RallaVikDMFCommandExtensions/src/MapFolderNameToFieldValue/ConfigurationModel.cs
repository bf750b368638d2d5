/*
 * Holds the top-level mapping settings: two on/off switches plus the list of per-content-type
 * mapping entries.
 */
using System.Collections.Generic;
namespace RallaVik.DMF.CommandExtensions.MapFolderNameToFieldValue {
    public class ConfigurationModel {
        public bool Disabled { get; set; }

        public bool EnableMultipleMapping { get; set; }

        public List<ContentTypeMap> TargetContentTypes { get; set; }
    }
}
