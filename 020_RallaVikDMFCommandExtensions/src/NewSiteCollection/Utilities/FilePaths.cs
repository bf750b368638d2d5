/*
 * Keeps the relative location of the new-site-collection configuration file and joins it onto the
 * shared store path using the platform's directory separator.
 */
using System.IO;
using RallaVik.DMF.CommandExtensions.Internal;

namespace RallaVik.DMF.CommandExtensions.NewSiteCollection.Utilities
{
    internal static class FilePaths
    {
        internal const string NewSiteCollectionConfigPath = "Extensions\\CreateNewSiteCollection\\NewSiteCollectionConfiguration.xml";

        internal static string NewSiteCollectionStorePath => $"{CommonFilePaths.RallaVikStorePath}{Path.DirectorySeparatorChar}{NewSiteCollectionConfigPath}";
    }
}
