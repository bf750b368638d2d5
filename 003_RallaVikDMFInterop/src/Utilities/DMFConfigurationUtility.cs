using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.WPFExtensions.Utilities;
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Threading.Tasks;

namespace RallaVik.DMF.Interop.Utilities
{
    /// <summary>
    /// Expose APIs for updating or retrieving any DMF backend configurations.
    /// </summary>
    public static class DMFConfigurationUtility
    {
        /// <summary>
        /// Last write times in UTC file-time units, keyed by the caller's relative path and
        /// ignoring case, so paths differing only in case share one entry.
        /// </summary>
        private static readonly ConcurrentDictionary<string, long> s_lastUpdated =
            new ConcurrentDictionary<string, long>(StringComparer.OrdinalIgnoreCase);

		/// <summary>
		/// Download files or folders from the central configuration server to the local machine.
		/// </summary>
		public static async Task<string> DownloadFileFromCentralConfigurationLocationAsync(string relativeFilePath)
		{
            // Returned as is if the service call does not set it.
            string localDownloadPath = String.Empty;

            await ServiceProxy.ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy =>
            {
                localDownloadPath = await proxy.DownloadFileFromCentralConfigurationLocationAsync(relativeFilePath, DMFUtilities.WindowsUtils.RallaVikRoamingAppDataRoot());
            });

            return localDownloadPath;
		}

        /// <summary>
        /// Get a stream to a local configuration file to preserve DMF's file structure.
        /// Note that the caller needs to dispose the file stream when finished. Example:
        /// using (var fileStream = GetLocalConfigurationFile(@"My Configuration\Folder\Settings.txt"))
        /// {
        ///     fileStream.Read(...);
        /// }
        /// </summary>
        /// <param name="relativeFilePath">The configuration file name.</param>
        /// <returns></returns>
        public static FileStream GetLocalConfigurationFile(string relativeFilePath)
        {
            var file = Path.Combine(DMFUtilities.WindowsUtils.RallaVikRoamingAppDataRoot(),relativeFilePath);

            if (!File.Exists(file))
            {
                // A missing file gives null rather than an exception, so callers must check for
                // it.
                return null;
            }

            return new FileStream(file, FileMode.Open, FileAccess.Read);
        }

        /// <summary>
        /// Determines whether or not the provided IDMFExtension's configuration has changed since the last time this API was called.
        /// If this is the first time being called, the return value will be true.
        /// </summary>
        /// <param name="extension">The IDMFExtension whose backend configuration will be checked for changes.</param>
        /// <returns></returns>
        public static bool IsConfigUpdated(IDMFExtension @extension)
        {
            // Throws if extension is null.
            return IsConfigUpdated(@extension.ConfigurationFiles);
        }

        /// <summary>
        /// Determines whether or not the provided files or folders have changed since the last time this API was called with that input.
        /// If this is the first time being called, the return value will be true.
        /// </summary>
        /// <param name="fileOrFolderPaths">An array of files or folder paths under the DMF Store directory.</param>
        /// <returns></returns>
        public static bool IsConfigUpdated(string[] fileOrFolderPaths)
        {
            // A null array reports no change, while an empty or all-blank array also returns false
            // because nothing is checked.
            if(fileOrFolderPaths == null)
            {
                return false;
            }

            bool isConfigUpdated = false;

            foreach (var filePath in fileOrFolderPaths.Where(path => !string.IsNullOrEmpty(path)))
            {
                try
                {
                    // Unlike the read methods above, these paths resolve under the store location,
                    // not the roaming app data root.
                    var fullPath = Path.Combine(DMFUtilities.WindowsUtils.StoreLocation(), filePath);

                    // A path that does not exist yields the fixed "file not found" time rather
                    // than an error, so a deleted file reads as a change once and then as steady.
                    long currentTime = File.GetLastWriteTime(fullPath).ToFileTimeUtc();

                    // Every path is processed even after a change is found, so all timestamps stay
                    // current; the first sighting always counts as a change.
                    s_lastUpdated.AddOrUpdate(filePath, (key) =>
                    {
                        isConfigUpdated = true;
                        return currentTime;
                    }, (key, lastRecordedTime) =>
                    {
                        if (!currentTime.Equals(lastRecordedTime))
                        {
                            isConfigUpdated = true;
                        }

                        return currentTime;
                    });
                }
                catch (Exception ex)
                {
                    // A failing path is logged and skipped and does not mark the result as
                    // changed.
                    DMFUtilities.Trace.WriteError(string.Format("Exception occurred for path '{0}': {1}", filePath, ex));
                }
            }

            return isConfigUpdated;
        }

        /// <summary>
        /// Refreshes the DMF configuration in all applications that are open.
        /// </summary>
        /// <returns>The task</returns>
        public static async Task RefreshConfigurationDataAsync()
        {
            await ConfigurationUtility.RefreshConfigurationDataAsync();
        }

        public static string GetCentralConfigurationLocation()
        {
            return ConfigurationUtility.GetCentralConfigurationLocation();
        }

        public static void UpdateCentralConfigurationLocation(string configLocation)
        {
            ConfigurationUtility.UpdateCentralConfigurationLocation(configLocation);
        }
	}
}
