/*
 * Computes, once when the type is first used, the folder and file paths the tool relies on. These
 * are Program Files folders for payloads and dependencies, a roaming application data folder for
 * the token cache and stored configuration, and local application data folders for tracing output,
 * logs, diagnostics, exports and batch results. Some paths come from Path.Combine and others from
 * concatenation with a trailing backslash, which lets a file name be appended directly. None of
 * this code creates the folders.
 */
using System;
using System.IO;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain.Paths
{
    public static class FilePaths
    {
        const string DmfFolder = "RallaVik DMF";
        const string RallaVik = "RallaVik";
        const string MiverenFolder = "MIVEREN";
        const string RallaVikMiverenFolder = "RallaVik MIVEREN";
        const string ExportsFolder = "Exports";
        const string BatchResultsFolder = "Batch Results";
        const string OutputFolder = "Output";
        const string LogsFolder = "Logs";
        const string DependenciesFolder = "Dependencies";
        const string DiagnosticsFolder = "Diagnostics";
        const string PayloadsFolder = "Payloads";
        const string CacheFolder = "Cache";
        const string StoreFolder = "Store";
        const string TracingFolder = "Tracing";
        const string StandaloneFolder = "Standalone";

        // Program Files RallaVik MIVEREN folders
        static readonly string s_programFilesLocation = string.IsNullOrWhiteSpace(Environment.GetEnvironmentVariable("ProgramW6432"))
            ? Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            : Environment.GetEnvironmentVariable("ProgramW6432");

        /// <summary>
        /// Static initialisers run in the order they are written, so each path must stay below the
        /// fields it is built from; if a line moves above its base, Path.Combine receives null and
        /// type initialisation fails. ProgramW6432 is preferred above because it names the 64-bit
        /// Program Files folder even in a 32-bit process, where SpecialFolder.ProgramFiles points
        /// to the x86 folder.
        /// </summary>
        static readonly string s_programFilesMiverenLocation = Path.Combine(s_programFilesLocation, RallaVik, MiverenFolder);

        public static readonly string PayloadSourceLocation = Path.Combine(s_programFilesMiverenLocation, PayloadsFolder);
        public static readonly string ProgramFilesMiverenPnpCoreLocation = Path.Combine(s_programFilesMiverenLocation, "PnpCore");
        /// <summary>
        /// Dependencies sits under PnpCore, giving Program
        /// Files\RallaVik\MIVEREN\PnpCore\Dependencies.
        /// </summary>
        public static readonly string ProgramFilesMiverenDependenciesLocation = Path.Combine(ProgramFilesMiverenPnpCoreLocation, DependenciesFolder);

        public static readonly string ProgramFilesMmvspStandaloneLocation = Path.Combine(s_programFilesMiverenLocation, StandaloneFolder);

        // AppData Roaming RallaVik MIVEREN folders
        static readonly string s_standaloneAppDataRoamingMiverenLocation = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                                    +"\\"+ RallaVikMiverenFolder;

        // This folder contains the saved access tokens.
        static readonly string s_standaloneAppDataRoamingMiverenCacheLocation = Path.Combine(s_standaloneAppDataRoamingMiverenLocation, CacheFolder);

        public static readonly string StandaloneAppDataRoamingMiverenStoreLocation = Path.Combine(s_standaloneAppDataRoamingMiverenLocation, StoreFolder);

        // AppData Local\RallaVik DMF folders
        static readonly string s_appDataLocalDmfLocation = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                                                           + "\\" + DmfFolder + "\\";

        /// <summary>
        /// Path.Combine does not double the trailing backslash of the base. Its result has no
        /// trailing separator, so the next line adds one explicitly.
        /// </summary>
        static readonly string s_appDataLocalDmfTracingLocation = Path.Combine(s_appDataLocalDmfLocation, TracingFolder);
        static readonly string s_appDataLocalDmfTracingMiverenLocation = s_appDataLocalDmfTracingLocation + "\\" + MiverenFolder + "\\";

        /// <summary>
        /// This gives LocalAppData\RallaVik DMF\Tracing\MIVEREN\Output\, and the trailing separator
        /// lets TempLog.txt be appended directly.
        /// </summary>
        public static readonly string OutputLocation = s_appDataLocalDmfTracingMiverenLocation + OutputFolder + "\\";
        public static readonly string TempLogFilePath = OutputLocation + "TempLog.txt";

        // AppData Local\RallaVik MIVEREN folders
        static readonly string s_standaloneAppDataLocalMiverenLocation = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                                                                      + "\\" + RallaVikMiverenFolder + "\\";

        /// <summary>
        /// Each standalone local folder ends in a backslash, so file names can be concatenated
        /// straight onto it.
        /// </summary>
        public static readonly string StandaloneBatchResultsLocation = s_standaloneAppDataLocalMiverenLocation + BatchResultsFolder + "\\";
        public static readonly string StandaloneDiagnosticsLocation = s_standaloneAppDataLocalMiverenLocation + DiagnosticsFolder + "\\";
        public static readonly string StandaloneExportLocation = s_standaloneAppDataLocalMiverenLocation + ExportsFolder + "\\";
        public static readonly string StandaloneLogLocation = s_standaloneAppDataLocalMiverenLocation + LogsFolder + "\\";

        /// <summary>
        /// This mirrors OutputLocation and TempLogFilePath, but under the RallaVik MIVEREN local
        /// folder instead of the DMF tracing folder.
        /// </summary>
        public static readonly string StandaloneOutputLocation = s_standaloneAppDataLocalMiverenLocation + OutputFolder + "\\";
        public static readonly string StandaloneTempLogFilePath = StandaloneOutputLocation + "TempLog.txt";


        public static string TokenCacheDirectory()
        {
            return s_standaloneAppDataRoamingMiverenCacheLocation;
        }

        public static string BulkProvisioningFilePath()
        {
            // The file sits in the roaming Store folder, next to the Cache folder that holds
            // tokens.
            return Path.Combine(StandaloneAppDataRoamingMiverenStoreLocation, "BulkProvisioning.json.config");
        }

        public static string StandaloneFullLogFilePath()
        {
            // The name carries the local date as yyyyMMdd, so all calls on one day share a file
            // and a run that crosses midnight moves to a new one.
            return $"{StandaloneLogLocation}FullLog_{DateTime.Now:yyyyMMdd}.txt";
        }
    }
}
