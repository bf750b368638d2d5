/*
 * Holds the new-site configuration path relative to the store and its full path under the shared
 * store directory.
 */
using RallaVik.DMF.CommandExtensions.Internal;
using System.IO;

namespace RallaVik.DMF.CommandExtensions.NewSite.Utilities
{
	internal static class FilePaths
	{
		internal const string NewSiteConfigPath = @"Extensions\CreateNewSite\NewSiteConfiguration.xml";
		internal static string NewSiteStorePath => $@"{CommonFilePaths.RallaVikStorePath}{Path.DirectorySeparatorChar}{NewSiteConfigPath}";
	}
}
