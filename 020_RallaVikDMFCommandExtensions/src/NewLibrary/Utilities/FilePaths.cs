/*
 * Builds the locations of the four create-new-library XML files. Each relative path sits under a
 * shared extensions folder, and each store path prefixes it with the common store root and the
 * platform directory separator. The relative paths also appear in log messages, such as the
 * invalid-configuration error.
 */
using System.IO;
using RallaVik.DMF.CommandExtensions.Internal;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.Utilities
{
    internal static class FilePaths
    {
        private const string ExtensionsFolder = @"Extensions\CreateNewLibrary\";
        internal const string NewLibrariesConfigPath = ExtensionsFolder + @"NewLibraries.xml";
        internal const string NewLibraryConfigurationConfigPath = ExtensionsFolder + @"NewLibraryConfiguration.xml";
        internal const string NewLibraryContentsConfigPath = ExtensionsFolder + @"NewLibraryContents.xml";
        internal const string UpdateLibraryConfigurationConfigPath = ExtensionsFolder + @"UpdateLibraryConfiguration.xml";

        /// <summary>
        /// The separator between the root and the relative path follows the platform, but the
        /// relative part keeps its literal backslashes: root, separator, then
        /// Extensions\CreateNewLibrary\NewLibraries.xml.
        /// </summary>
        internal static string NewLibrariesStorePath =>
            $"{CommonFilePaths.RallaVikStorePath}{Path.DirectorySeparatorChar}{NewLibrariesConfigPath}";

        internal static string NewLibraryConfigurationStorePath =>
            $"{CommonFilePaths.RallaVikStorePath}{Path.DirectorySeparatorChar}{NewLibraryConfigurationConfigPath}";

        internal static string NewLibraryContentsStorePath =>
            $"{CommonFilePaths.RallaVikStorePath}{Path.DirectorySeparatorChar}{NewLibraryContentsConfigPath}";

        internal static string UpdateLibraryConfigurationStorePath =>
            $"{CommonFilePaths.RallaVikStorePath}{Path.DirectorySeparatorChar}{UpdateLibraryConfigurationConfigPath}";
    }
}
