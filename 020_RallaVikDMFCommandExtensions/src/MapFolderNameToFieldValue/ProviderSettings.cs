/*
 * Builds the MapFolderNameToFieldValue settings, meaning the multiple-mapping flag and the list of
 * content type field mappings. They come from a JSON file under the store path, or else from
 * values under the current user's registry. A file that deserializes ends loading even when it is
 * marked disabled. The registry path runs only when TryDeserializeFromFile reports failure or
 * throws. That path reads the root flags first, then builds one ContentTypeMap for each child key
 * of TargetContentTypes and fills its filter dictionaries from multi-string values.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using RallaVik.DMF.CommandExtensions.Internal;
using Microsoft.Win32;
using JsonSerializer = RallaVik.DMF.CommandExtensions.Internal.JsonSerializer;

namespace RallaVik.DMF.CommandExtensions.MapFolderNameToFieldValue
{
    /// <summary>
    /// This class gets the following settings from the registry entries defined in "\installers\MapFolderNameToFieldValue-azure.ps1":<br/>
    /// Disable:boolean, EnableMultiple:boolean
    /// </summary>
    internal class ProviderSettings
    {
        internal const string ConfigPath = @"Extensions\MapFolderNameToFieldValue\configuration.json.config";

        /// <summary>
        /// Full file path: the store root, a platform separator, then ConfigPath, whose own
        /// separators are backslashes as written.
        /// </summary>
        private static readonly string s_appDataConfigPath = $@"{CommonFilePaths.RallaVikStorePath}{Path.DirectorySeparatorChar}{ConfigPath}";

        /// <summary>
        /// Returns <i>false</i> if this class does not have the required settings to create an instance.
        /// </summary>
        public bool SettingsAreValid => FieldMappings.Count > 0;

        /// <summary>
        /// Gets the <see cref="bool"/> value indicating whether to map multiple values to multi-select taxonomy and lookup fields.
        /// </summary>
        public bool EnableMultipleMapping { get; private set; }

        /// <summary>
        /// Gets a collection of <see cref="ContentTypeMap"/> containing field mappings for the target list content type.
        /// </summary>
        public List<ContentTypeMap> FieldMappings { get; private set; } = new List<ContentTypeMap>();

        /// <summary>
        /// Initializes a new instance of the <see cref="ProviderSettings"/> class.
        /// </summary>
        public ProviderSettings()
        {
            // The configuration file is read first. The per-user registry settings
            // are only loaded when no configuration file could be read.

            if (LoadConfigFromFile())
            {
                // A file that was read ends loading here even if it disabled the extension, so
                // registry values are never mixed with file values.
                return;
            }

            LoadSettingsFromRegistry();
        }

        private bool LoadConfigFromFile()
        {
            try
            {
                // False from the deserializer means no usable file, and returning false makes the
                // constructor fall back to the registry.
                if (!JsonSerializer.TryDeserializeFromFile<ConfigurationModel>(s_appDataConfigPath, out var config))
                {
                    return false;
                }

                if (config.Disabled)
                {
                    // Disabled counts as loaded: returning true stops the registry fallback, and
                    // FieldMappings stays empty, so SettingsAreValid is false.
                    return true;
                }

                EnableMultipleMapping = config.EnableMultipleMapping;
                // A file without TargetContentTypes yields an empty list rather than null, so
                // SettingsAreValid can still read Count.
                FieldMappings = config.TargetContentTypes ?? new List<ContentTypeMap>();

                return true;
            }
            catch (Exception e)
            {
                // Any exception while reading the file is logged as an error and treated like a
                // missing file, so the registry is tried next.
                Interop.Logging.LogError(e);
                return false;
            }
        }

        private void LoadSettingsFromRegistry()
        {
            try
            {
                // If the extension behavior is disabled, do not continue.
                if (IsDisabled(RegistryPaths.Root))
                {
                    // A set Disable value under the root key leaves EnableMultipleMapping false
                    // and FieldMappings empty.
                    return;
                }

                EnableMultipleMapping = GetRegBool(RegistryPaths.Root, RegistryPaths.EnableMultiple);

                // OpenSubKey returns null when the TargetContentTypes key does not exist under
                // HKEY_CURRENT_USER, and the next check handles that case.
                using (var rkTargetContentTypes = Registry.CurrentUser.OpenSubKey(RegistryPaths.TargetContentTypes))
                {
                    if (rkTargetContentTypes == default(RegistryKey))
                    {
                        return;
                    }

                    var keyNames = rkTargetContentTypes.GetSubKeyNames();
                    if (keyNames.Length == 0)
                    {
                        return;
                    }

                    // Each child key name is appended to the TargetContentTypes path, so a child
                    // named Docs is read from TargetContentTypes\Docs. Children that are disabled
                    // or incomplete return null and are skipped.
                    foreach (var keyName in keyNames)
                    {
                        var mapping = GetContentTypeMapForKey($@"{RegistryPaths.TargetContentTypes}\{keyName}");
                        if (mapping != null)
                        {
                            FieldMappings.Add(mapping);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Failures are only logged as a warning, and any mappings added before the failing
                // key stay in FieldMappings.
                Interop.Logging.LogWarning($"Warning - Invalid Registry settings for extension {nameof(MapFolderNameToFieldValue)}:\r\n{e}");
            }
        }

        private static bool IsDisabled(string regKeyPath)
        {
            return GetRegBool(regKeyPath, RegistryPaths.Disable);
        }

        private static bool GetRegBool(string regKeyPath, string regParam)
        {
            var result = GetRegistryKeyValue(regKeyPath, regParam);
            // A missing key or value gives false. Convert.ToBoolean treats a DWORD as true when it
            // is nonzero, while a string value must read True or False, otherwise it throws to the
            // caller's catch.
            return result != null && Convert.ToBoolean(result);
        }

        private static object GetRegistryKeyValue(string regKeyPath, string regParam)
        {
            using (var rkRoot = Registry.CurrentUser.OpenSubKey(regKeyPath))
            {
                if (rkRoot == default(RegistryKey))
                {
                    return null;
                }

                // GetValue returns null for a value name that does not exist, so callers see null
                // for both a missing key and a missing value.
                var rootKeyData = rkRoot.GetValue(regParam);
                if (rootKeyData == null)
                {
                    return null;
                }

                return rootKeyData;
            }
        }

        private static ContentTypeMap GetContentTypeMapForKey(string keyPath)
        {
            // If the target list content type mapping is disabled, do not continue.
            if (IsDisabled(keyPath))
            {
                return null;
            }

            var mapping = new ContentTypeMap();

            // If the registry key target list content type name does not exist, do not continue.
            if (GetRegistryKeyValue(keyPath, RegistryPaths.ContentTypeName) is not string contentTypeName)
            {
                return null;
            }

            mapping.ContentTypeName = contentTypeName;

            // If the registry key filters do not exist, do not continue.
            if (GetRegistryKeyValue(keyPath, RegistryPaths.MapToFieldInternalName) is not string fieldValue)
            {
                return null;
            }

            // Spaces are removed before splitting on backslash, slash, comma, pipe or semicolon,
            // so "Title; Category|Region" becomes Title, Category and Region. Empty entries are
            // kept, so "A,,B" yields an empty name between A and B.
            mapping.FieldInternalNames = fieldValue.Replace(" ", string.Empty)
                .Split(new[] { @"\", "/", ",", "|", ";" }, StringSplitOptions.None).ToList();

            // IgnoreCase is false when the value is absent.
            mapping.IgnoreCase = GetRegBool(keyPath, RegistryPaths.IgnoreCase);

            // Each ignored list is added before its allowed list. Because an existing key is never
            // overwritten, an entry that appears in both lists stays false.
            AddIgnoredFilterValues(keyPath, RegistryPaths.IgnoredContainerTypes, mapping.ContainerFilters);
            AddAllowedFilterValues(keyPath, RegistryPaths.AllowedContainerTypes, mapping.ContainerFilters);

            AddIgnoredFilterValues(keyPath, RegistryPaths.IgnoredRootContainerTypes, mapping.ContainerParentFilters);
            AddAllowedFilterValues(keyPath, RegistryPaths.AllowedRootContainerTypes, mapping.ContainerParentFilters);

            AddIgnoredFilterValues(keyPath, RegistryPaths.IgnoredLists, mapping.ListFilters);
            AddAllowedFilterValues(keyPath, RegistryPaths.AllowedLists, mapping.ListFilters);

            AddIgnoredFilterValues(keyPath, RegistryPaths.IgnoredSites, mapping.SiteFilters);
            AddAllowedFilterValues(keyPath, RegistryPaths.AllowedSites, mapping.SiteFilters);

            AddIgnoredFilterValues(keyPath, RegistryPaths.IgnoredHosts, mapping.HostFilters);
            AddAllowedFilterValues(keyPath, RegistryPaths.AllowedHosts, mapping.HostFilters);

            return mapping;
        }

        private static void AddIgnoredFilterValues(string regKeyPath, string regParam, IDictionary<string, bool> targetDictionary)
        {
            AddRegKeyFilterValues(regKeyPath, regParam, false, targetDictionary);
        }

        private static void AddAllowedFilterValues(string regKeyPath, string regParam, IDictionary<string, bool> targetDictionary)
        {
            AddRegKeyFilterValues(regKeyPath, regParam, true, targetDictionary);
        }

        private static void AddRegKeyFilterValues(string regKeyPath, string regParam, bool value, IDictionary<string, bool> targetDictionary)
        {
            // Only a multi-string registry value comes back as string[], so a single string or a
            // number value is passed over without effect.
            if (GetRegistryKeyValue(regKeyPath, regParam) is string[] items)
            {
                AddItemsFromMultiLineToDictionary(items, value, targetDictionary);
            }
        }

        private static void AddItemsFromMultiLineToDictionary(IReadOnlyCollection<string> items, bool value, IDictionary<string, bool> targetDictionary)
        {
            if (items.Count == 0)
            {
                return;
            }

            foreach (var item in items)
            {
                // Blank entries are dropped and the first occurrence of an entry wins, using
                // whatever key comparer the dictionary was built with.
                if (!string.IsNullOrWhiteSpace(item) && !targetDictionary.ContainsKey(item))
                {
                    targetDictionary.Add(item, value);
                }
            }
        }
    }
}
