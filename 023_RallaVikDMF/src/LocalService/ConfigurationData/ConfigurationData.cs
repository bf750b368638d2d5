/*
 * Keeps a local copy of a fixed set of configuration files and folders in the store location in
 * step with a central library, using a change token to decide when to fetch again. The constructor
 * loads a token saved by an earlier run into a static field. RefreshAsync asks RefreshUtility for
 * the library's current token and compares it with that field. It then downloads either every
 * entry or only the entries missing locally. The token is written back to disk only after a
 * download finished without an exception, so the next refresh sees the same difference and tries
 * again. DeleteAndRefreshAsync, and RefreshAsync when no central location is set, skip the token
 * and fetch every entry.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using DMFUtilities;
using RallaVik.DMF.LocalService.Service;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.LocalService.ConfigurationData
{
    public class ConfigurationData
    {
        static string StoreLocation => WindowsUtils.StoreLocation();

        static string CentralConfigurationLocation => ConfigurationUtility.GetCentralConfigurationLocation();

        /// <summary>
        /// Limit passed to RefreshUtility; a library with more items than this makes the token
        /// lookup return null, and RefreshAsync then downloads nothing.
        /// </summary>
        static int MaxItemCount => DMFSettings.Current.ConfigurationDataMaxItemCount.Value;

        /// <summary>
        /// Shared by all instances; empty means no token is stored yet, which makes RefreshUtility
        /// build a starting token from the current time.
        /// </summary>
        static string s_lastChangeToken = string.Empty;

        static string LastChangeTokenFilePath => Path.Combine(StoreLocation, "ConfigurationDataChangeToken.bin");

        /// <summary>
        /// Each entry is a path relative to StoreLocation, where its local presence is checked; a
        /// new list is built on every access.
        /// </summary>
        static IEnumerable<string> DataToBeDownloaded => new List<string> { "TreeNodesToHide.xml", "Extensions", "Config", "Templates" };

        public ConfigurationData()
        {
            // Every construction reloads the shared static token from the token file.
            InitializeLastChangeToken();
        }

        internal async Task DeleteAndRefreshAsync()
        {
            // Passing true fetches every entry even when it already exists locally; the change
            // token is neither compared nor saved.
            await DownloadConfigurationFilesFromCentralLocationAsync(true);
        }

        internal async Task RefreshAsync()
        {
            if (string.IsNullOrEmpty(CentralConfigurationLocation))
            {
                Trace.WriteInformation(
                    "Central configuration location is null or empty. " +
                    "Existing local configuration will be deleted and no configuration files will be downloaded.");
                await DownloadConfigurationFilesFromCentralLocationAsync(true);
                return;
            }

            var lastChangeToken = await RefreshUtility.GetLastChangeTokenFromLibraryAsync(
                CentralConfigurationLocation,
                s_lastChangeToken,
                MaxItemCount);

            // Null comes back when the library holds more items than MaxItemCount.
            if (lastChangeToken == null)
            {
                Trace.WriteInformation(
                    $"Last change token for central configuration location '{CentralConfigurationLocation}' could not be retrieved. " +
                    "No configuration files will be downloaded.");
                return;
            }

            // Case is ignored, so tokens differing only in letter case count as unchanged; even
            // then the call below still fetches entries missing from the store location.
            var isUpdateAvailable = !string.Equals(lastChangeToken, s_lastChangeToken, StringComparison.OrdinalIgnoreCase);

            bool downloadSucceeded = await DownloadConfigurationFilesFromCentralLocationAsync(isUpdateAvailable);

            // The token is saved only after the download call returns. That call catches its own
            // exceptions, so the token is advanced only when the download succeeded.
            if (isUpdateAvailable && downloadSucceeded)
            {
                PersistUpdatedChangeToken(lastChangeToken);
            }
        }

        static void InitializeLastChangeToken()
        {
            try
            {
                // A missing file leaves the token empty, as on a first run.
                if (!File.Exists(LastChangeTokenFilePath))
                {
                    return;
                }

                using (var fileStream = new FileStream(LastChangeTokenFilePath, FileMode.Open))
                using (var reader = new StreamReader(fileStream))
                {
                    s_lastChangeToken = reader.ReadToEnd();
                }
            }
            catch (Exception ex)
            {
                Trace.WriteInformation($"Exception occurred while trying to initialize last change token: {ex}");
                // Falling back to empty makes the next refresh start from a freshly built token.
                s_lastChangeToken = string.Empty;
            }
        }

        static void PersistUpdatedChangeToken(string lastChangeToken)
        {
            s_lastChangeToken = lastChangeToken;

            // FileMode.Create replaces any earlier token file.
            using (var fileStream = new FileStream(LastChangeTokenFilePath, FileMode.Create))
            using (var writer = new StreamWriter(fileStream))
            {
                writer.Write(s_lastChangeToken);
            }
        }

        static async Task<bool> DownloadConfigurationFilesFromCentralLocationAsync(bool isUpdateAvailable)
        {
            try
            {
                foreach (var relativeFileOrFolderPath in DataToBeDownloaded)
                {
                    var localFileOrFolderPath = Path.Combine(StoreLocation, relativeFileOrFolderPath);

                    // Without an update, an entry is fetched only if neither a file nor a folder
                    // exists at its local path, so a deleted local 'Templates' folder is restored.
                    if (!isUpdateAvailable && LocalFileOrFolderExists(localFileOrFolderPath))
                    {
                        continue;
                    }

                    // The first exception ends the loop, so later entries are skipped and false is
                    // returned.
                    await DMFServiceAsync.Current.DownloadFileFromCentralConfigurationLocationAsync(
                        relativeFileOrFolderPath,
                        StoreLocation);
                }
                return true;
            }
            catch (Exception ex)
            {
                Trace.WriteWarning(
                    $"Exception occurred while trying to download configuration files from central location: {CentralConfigurationLocation} - {ex}");
                return false;
            }
        }

        static bool LocalFileOrFolderExists(string localFileOrFolderPath)
        {
            return File.Exists(localFileOrFolderPath) || Directory.Exists(localFileOrFolderPath);
        }
    }
}
