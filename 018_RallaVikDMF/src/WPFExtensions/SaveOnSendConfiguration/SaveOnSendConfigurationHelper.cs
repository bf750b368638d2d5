/*
 * Loads the list of save-on-send configuration entries. It first tries a JSON file under the store
 * folder's Config subfolder, and if that can't be loaded it falls back to the user-options
 * setting. It uses the built-in default list when neither source yields any entries or when
 * loading throws. The two out flags tell the caller which source supplied the result.
 */
using RallaVik.DMF.ServiceTypes;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace RallaVik.DMF.WPFExtensions.SaveOnSendConfiguration
{
    public static class SaveOnSendConfigurationHelper
    {
        public static IList<ServiceTypes.SaveOnSendConfiguration> LoadSaveOnSendConfiguration(out bool isConfigurationFileApplied, out bool isDefaultConfiguration)
        {
            // Set up front because the try path only sets it on the fallback branch;
            // isConfigurationFileApplied is set by the loader instead. A file that deserializes
            // with no entries therefore reports both flags as true.
            isDefaultConfiguration = false;

            try
            {
                var configuration = LoadConfigurationFromSettings(Path.Combine(DMFUtilities.RegistryUtils.GetStoreFolder(), "Config", "saveOnSendConfiguration.json.config"), out isConfigurationFileApplied);

                var list = configuration?.SaveOnSendConfiguration;
                // Covers a null configuration object, a null list and an empty list alike, so all
                // three fall back to the default.
                if (list == null || !list.Any())
                {
                    DMFUtilities.Trace.WriteInformation("No custom save on send configuration defined. Falling back to default configuration.");

                    var deafaultConfiguration = ServiceTypes.SaveOnSendConfiguration.GetDefaultConfiguration();
                    isDefaultConfiguration = true;
                    return deafaultConfiguration;
                }

                return list;
            }
            catch (System.Exception e)
            {
                DMFUtilities.Trace.WriteError($"Failed to load save on send configuration. Falling back to default configuration. Exception: {e}");

                var deafaultConfiguration = ServiceTypes.SaveOnSendConfiguration.GetDefaultConfiguration();
                isDefaultConfiguration = true;
                // Must be assigned here because the exception may be thrown before the loader
                // assigns its out parameter.
                isConfigurationFileApplied = false;
                return deafaultConfiguration;
            }
        }

        private static SaveOnSendMessageClassConfiguration LoadConfigurationFromSettings(string localConfigurationFilePath, out bool isConfigurationFileApplied)
        {
            SaveOnSendMessageClassConfiguration configuration;
            // When TryDeserializeFromFile returns false (for example, no file or unreadable JSON),
            // the settings value is used instead.
            if (JsonSerializer.TryDeserializeFromFile<SaveOnSendMessageClassConfiguration>(localConfigurationFilePath, out configuration))
            {
                isConfigurationFileApplied = true;
                DMFUtilities.Trace.WriteInformation($"Save on send configuration loaded from '{localConfigurationFilePath}'.");
            }
            else
            {
                // Reload is called before Value is read, so the configuration comes from the
                // setting as it is stored now.
                DMFUtilities.DMFSettings.Current.SaveOnSendConfiguration.Reload();
                configuration = DMFUtilities.DMFSettings.Current.SaveOnSendConfiguration.Value;
                isConfigurationFileApplied = false;
                DMFUtilities.Trace.WriteInformation($"Save on send configuration loaded from user options.");
            }

            return configuration;
        }
    }
}
