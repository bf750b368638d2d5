/*
 * Builds the file-system locations the provisioning code reads from and writes to as static
 * strings, computed once when the class is first used. Three roots feed it. Program Files holds
 * installed payloads, configuration and built-in XML. Roaming app data holds licences and custom
 * stores. Local app data holds diagnostics, exports, logs and output. The XML file methods all go
 * through Get_Xml_Location, which picks the built-in folder or one of two custom stores from the
 * DataType and standalone flag, then appends a subfolder and file name. Many locations end in a
 * separator so callers can append names directly.
 */
using RallaVik.Solutions.Provisioning.Shared.Domain.Data;

using System;
using System.IO;
using static System.FormattableString;



namespace RallaVik.Solutions.Provisioning.Shared.Domain.Paths { 
    public static class FilePaths {
        /// <summary>
        /// Folder-name pieces joined into the paths below; renaming one moves every path that is
        /// built from it.
        /// </summary>
        private const string DMF_Folder = "RallaVik DMF";
        private const string Extensions_Folder = "Extensions";
        private const string Licence_Folder = "Licence";
        private const string RallaVik = "RallaVik";
        private const string MIVEREN_Folder = "MIVEREN";
        private const string RallaVik_MIVEREN_Folder = "RallaVik MIVEREN";
        private const string Exports_Folder = "Exports";
        private const string Output_Folder = "Output";
        private const string Logs_Folder = "Logs";
        private const string Dependencies_Folder = "Dependencies";
        private const string Diagnostics_Folder = "Diagnostics";
        private const string Payloads_Folder = "Payloads";
        private const string Configuration_Folder = "Configuration";
        private const string LicenceCheck_Folder = "LicenceCheck";
        private const string Support_Folder = "Support";
        private const string PnpCore_Folder = "PnpCore";
        private const string Store_Folder = "Store";
        private const string Tracing_Folder = "Tracing";
        private const string Standalone_Folder = "Standalone";
        private const string Xml_Folder = "XML";

        private const string Project_MIVEREN_Extension_Folder = "RallaVik.Solutions.Provisioning";
        private const string Project_PnpCore_Folder = "RallaVik.DMF.PnpCore";

        /// <summary>
        /// The platform's directory separator, so the paths below also name the right files outside Windows.
        /// </summary>
        private static char S => Path.DirectorySeparatorChar;

        /// <summary>
        /// Static readonly fields are initialised in declaration order, so each one may read only
        /// fields declared above it. A field moved below one that reads it would be null there,
        /// making Path.Combine throw or a concatenation lose its root. This field prefers
        /// ProgramW6432, which on 64-bit Windows names the 64-bit Program Files even from a 32-bit
        /// process. It falls back to the ProgramFiles special folder when the variable is unset or
        /// blank.
        /// </summary>
        private static readonly string ProgramFiles_Location = string.IsNullOrWhiteSpace(Environment.GetEnvironmentVariable("ProgramW6432")) ? Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) : Environment.GetEnvironmentVariable("ProgramW6432");
        /// <summary>
        /// Gives &lt;ProgramFiles&gt;\RallaVik\MIVEREN with no trailing separator; the locations
        /// built on it add their own where needed.
        /// </summary>
        private static readonly string ProgramFiles_MIVEREN_Location = Path.Combine(ProgramFiles_Location, RallaVik, MIVEREN_Folder);
        /// <summary>
        /// The trailing backslash is required because names are appended directly to
        /// Get_Xml_Location results, e.g. ...\RallaVik\MIVEREN\XML\ + Functions.xml.
        /// </summary>
        private static readonly string Xml_BuiltIn_Location = ProgramFiles_MIVEREN_Location + $@"{S}{Xml_Folder}{S}";
        /// <summary>
        /// These installed folders sit directly under the MIVEREN root and end without a separator,
        /// so appending a file name needs Path.Combine or an explicit separator.
        /// </summary>
        public static readonly string Payload_Source_Location = Path.Combine(ProgramFiles_MIVEREN_Location, Payloads_Folder);
        public static readonly string Configuration_Source_Location = Path.Combine(ProgramFiles_MIVEREN_Location, Configuration_Folder);
        public static readonly string ProgramFiles_LicenceCheck_Location = Path.Combine(ProgramFiles_MIVEREN_Location, LicenceCheck_Folder);
        public static readonly string ProgramFiles_MIVEREN_PnpCore_Location = Path.Combine(ProgramFiles_MIVEREN_Location, PnpCore_Folder);
        /// <summary>
        /// Nests one level deeper, under PnpCore:
        /// &lt;ProgramFiles&gt;\RallaVik\MIVEREN\PnpCore\Dependencies.
        /// </summary>
        public static readonly string ProgramFiles_MIVEREN_Dependencies_Location = Path.Combine(ProgramFiles_MIVEREN_PnpCore_Location, Dependencies_Folder);
        public static readonly string ProgramFiles_MIVEREN_Standalone_Location = Path.Combine(ProgramFiles_MIVEREN_Location, Standalone_Folder);

        /// <summary>
        /// Roaming root for standalone mode, &lt;ApplicationData&gt;\RallaVik MIVEREN\, ending in a
        /// separator.
        /// </summary>
        private static readonly string Standalone_AppData_Roaming_MIVEREN_Location = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + $@"{S}{RallaVik_MIVEREN_Folder}{S}";
        /// <summary>
        /// Path.Combine adds no second separator to a root that already ends in one, giving
        /// ...\RallaVik MIVEREN\Licence with nothing after it.
        /// </summary>
        public static readonly string Standalone_AppData_Roaming_MIVEREN_Licence_Location = Path.Combine(Standalone_AppData_Roaming_MIVEREN_Location, Licence_Folder);
        /// <summary>
        /// Concatenated rather than combined, to keep the trailing backslash: ...\RallaVik
        /// MIVEREN\Store\.
        /// </summary>
        public static readonly string StandaloneAppDataRoamingMiverenStoreLocation = Standalone_AppData_Roaming_MIVEREN_Location + $@"{Store_Folder}{S}";


        /// <summary>
        /// Roaming DMF root, &lt;ApplicationData&gt;\RallaVik DMF\, ending in a separator; the
        /// licence, store and support paths hang off it.
        /// </summary>
        private static readonly string AppData_Roaming_DMF_Location = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + $@"{S}{DMF_Folder}{S}";

        /// <summary>
        /// Gives ...\RallaVik DMF\Licence, the non-standalone counterpart of the standalone licence
        /// folder.
        /// </summary>
        public static readonly string AppData_Roaming_DMF_Licence_Location = Path.Combine(AppData_Roaming_DMF_Location, Licence_Folder);
        /// <summary>
        /// Path.Combine leaves no trailing separator, so the store extensions location adds one
        /// before Extensions, giving ...\RallaVik DMF\Store\Extensions\MIVEREN\.
        /// </summary>
        public static readonly string AppData_Roaming_DMF_Store_Location = Path.Combine(AppData_Roaming_DMF_Location, Store_Folder);

        /// <summary>
        /// A single fixed file path under the roaming DMF root, separate from FunctionsFilePath,
        /// whose location depends on DataType.
        /// </summary>
        public static readonly string Support_Functions_FilePath = AppData_Roaming_DMF_Location + $@"{S}{Support_Folder}{S}Functions.xml";

        /// <summary>
        /// Non-standalone custom XML root; Xml_Custom_Location returns it when standalone is false.
        /// </summary>
        private static readonly string AppData_Roaming_DMF_Store_Extensions_MIVEREN_Location = AppData_Roaming_DMF_Store_Location + $@"{S}{Extensions_Folder}{S}{MIVEREN_Folder}{S}";

        /// <summary>
        /// Local, non-roaming DMF root, &lt;LocalApplicationData&gt;\RallaVik DMF\, ending in a
        /// separator; the tracing tree is built under it.
        /// </summary>
        private static readonly string AppData_Local_DMF_Location = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + $@"{S}{DMF_Folder}{S}";
        /// <summary>
        /// No trailing separator here; the next line supplies it before MIVEREN.
        /// </summary>
        private static readonly string AppData_Local_DMF_Tracing_Location = Path.Combine(AppData_Local_DMF_Location, Tracing_Folder);
        /// <summary>
        /// Common parent of the diagnostics, exports, logs and output folders for non-standalone
        /// runs. It ends in a separator so the next four lines can append folder names directly.
        /// </summary>
        private static readonly string AppData_Local_DMF_Tracing_MIVEREN_Location = AppData_Local_DMF_Tracing_Location + $@"{S}{MIVEREN_Folder}{S}";
        /// <summary>
        /// For example, this gives &lt;LocalApplicationData&gt;\RallaVik
        /// DMF\Tracing\MIVEREN\Diagnostics\ with a trailing separator.
        /// </summary>
        public static readonly string Diagnostics_Location = AppData_Local_DMF_Tracing_MIVEREN_Location + $@"{Diagnostics_Folder}{S}";
        public static readonly string Export_Location = AppData_Local_DMF_Tracing_MIVEREN_Location + $@"{Exports_Folder}{S}";
        public static readonly string Log_Location = AppData_Local_DMF_Tracing_MIVEREN_Location + $@"{Logs_Folder}{S}";
        public static readonly string Output_Location = AppData_Local_DMF_Tracing_MIVEREN_Location + $@"{Output_Folder}{S}";
        /// <summary>
        /// Fixed file name inside Output; unlike FullLog_FilePath, it does not change from day to
        /// day.
        /// </summary>
        public static readonly string TempLog_FilePath = Output_Location + "TempLog.txt";

        /// <summary>
        /// Standalone logs and exports go under local app data RallaVik MIVEREN, not the DMF tracing
        /// tree.
        /// </summary>
        private static readonly string Standalone_AppData_Local_MIVEREN_Location = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + $@"{S}{RallaVik_MIVEREN_Folder}{S}";
        /// <summary>
        /// The same four folders and temp log as the tracing set above, rooted at the standalone
        /// local folder; each folder ends in a separator.
        /// </summary>
        public static readonly string Standalone_Diagnostics_Location = Standalone_AppData_Local_MIVEREN_Location + $@"{Diagnostics_Folder}{S}";
        public static readonly string Standalone_Export_Location = Standalone_AppData_Local_MIVEREN_Location + $@"{Exports_Folder}{S}";
        public static readonly string Standalone_Log_Location = Standalone_AppData_Local_MIVEREN_Location + $@"{Logs_Folder}{S}";
        public static readonly string Standalone_Output_Location = Standalone_AppData_Local_MIVEREN_Location + $@"{Output_Folder}{S}";
        public static readonly string Standalone_TempLog_FilePath = Standalone_Output_Location + "TempLog.txt";


        /// <summary>
        /// Relative path RallaVik\MIVEREN, not rooted at any folder.
        /// </summary>
        public static readonly string ExtensionSubFolder_Path = Path.Combine(RallaVik, MIVEREN_Folder);


        /// <summary>
        /// The temp folder as returned by Path.GetTempPath, which ends in a separator. It is read
        /// once at type initialisation, so later changes to TEMP are not seen.
        /// </summary>
        public static readonly string Payload_Destination_Location = System.IO.Path.GetTempPath();

        /// <summary>
        /// For BuiltIn data the standalone flag is ignored; e.g. Packages_FilePath(BuiltIn, true)
        /// gives &lt;Program Files&gt;\RallaVik\MIVEREN\XML\Packages.xml.
        /// </summary>
        public static string FunctionsFilePath(DataType dataType, bool standalone) => Get_Xml_Location(dataType, standalone) + "Functions.xml";
        /// <summary>
        /// Packages, RuleUI and UI files sit beside Functions.xml in the same XML root chosen by
        /// Get_Xml_Location.
        /// </summary>
        public static string Packages_FilePath(DataType dataType, bool standalone) => Get_Xml_Location(dataType, standalone) + "Packages.xml";
        public static string RuleUI_FilePath(DataType dataType, bool standalone) => Get_Xml_Location(dataType, standalone) + "RuleUI.xml";
        public static string UI_FilePath(DataType dataType, bool standalone) => Get_Xml_Location(dataType, standalone) + "UI.xml";

        /// <summary>
        /// MV subfolder of the chosen XML root, with a trailing separator. For example, (Custom,
        /// false) gives &lt;ApplicationData&gt;\RallaVik DMF\Store\Extensions\MIVEREN\MV\.
        /// </summary>
        public static string MV_Location(DataType dataType, bool standalone) => Get_Xml_Location(dataType, standalone) + $@"MV{S}";
        /// <summary>
        /// Each file below is the MV folder plus a fixed name. FindSiteList_FilePath returns
        /// FindSiteLists.xml, with a plural name.
        /// </summary>
        public static string DeleteSiteLists_FilePath(DataType dataType, bool standalone) => MV_Location(dataType, standalone) + "DeleteSiteLists.xml";
        public static string FindSiteList_FilePath(DataType dataType, bool standalone) => MV_Location(dataType, standalone) + "FindSiteLists.xml";
        public static string SiteCollections_FilePath(DataType dataType, bool standalone) => MV_Location(dataType, standalone) + "SiteCollections.xml";
        public static string SiteContentTypes_AdditionalSettings_FilePath(DataType dataType, bool standalone) => MV_Location(dataType, standalone) + "SiteContentTypes_AdditionalSettings.xml";
        public static string SiteListContents_FilePath(DataType dataType, bool standalone) => MV_Location(dataType, standalone) + "SiteListContents.xml";
        public static string SiteListItems_FilePath(DataType dataType, bool standalone) => MV_Location(dataType, standalone) + "SiteListItems.xml";
        public static string SiteLists_AdditionalSettings_FilePath(DataType dataType, bool standalone) => MV_Location(dataType, standalone) + "SiteLists_AdditionalSettings.xml";
        public static string SiteLists_CalculatedColumns_FilePath(DataType dataType, bool standalone) => MV_Location(dataType, standalone) + "SiteLists_CalculatedColumns.xml";
        public static string SiteLists_ColumnDefaultValues_FilePath(DataType dataType, bool standalone) => MV_Location(dataType, standalone) + "SiteLists_ColumnDefaultValues.xml";
        public static string SiteLists_ContentTypes_AddColumns_FilePath(DataType dataType, bool standalone) => MV_Location(dataType, standalone) + "SiteLists_ContentTypes_AddColumns.xml";
        public static string SiteLists_ContentTypes_HideColumns_FilePath(DataType dataType, bool standalone) => MV_Location(dataType, standalone) + "SiteLists_ContentTypes_HideColumns.xml";
        public static string SiteLists_ContentTypes_RequiredColumns_FilePath(DataType dataType, bool standalone) => MV_Location(dataType, standalone) + "SiteLists_ContentTypes_RequiredColumns.xml";
        public static string SiteLists_DeleteContentTypes_FilePath(DataType dataType, bool standalone) => MV_Location(dataType, standalone) + "SiteLists_DeleteContentTypes.xml";
        public static string SiteLists_DeleteViews_FilePath(DataType dataType, bool standalone) => MV_Location(dataType, standalone) + "SiteLists_DeleteViews.xml";
        public static string Sites_FilePath(DataType dataType, bool standalone) => MV_Location(dataType, standalone) + "Sites.xml";
        public static string Teams_FilePath(DataType dataType, bool standalone) => MV_Location(dataType, standalone) + "Teams.xml";
        public static string Channels_FilePath(DataType dataType, bool standalone) => MV_Location(dataType, standalone) + "Channels.xml";

        /// <summary>
        /// PnP subfolder with a trailing separator. For example, (Custom, true) gives
        /// &lt;ApplicationData&gt;\RallaVik MIVEREN\Store\PnP\.
        /// </summary>
        public static string Pnp_Location(DataType dataType, bool standalone) => Get_Xml_Location(dataType, standalone) + $@"PnP{S}";
        public static string SiteColumns_FilePath(DataType dataType, bool standalone) => Pnp_Location(dataType, standalone) + "SiteColumns.xml";
        public static string SiteContentTypes_FilePath(DataType dataType, bool standalone) => Pnp_Location(dataType, standalone) + "SiteContentTypes.xml";
        public static string SiteCollectionFeatures_FilePath(DataType dataType, bool standalone) => Pnp_Location(dataType, standalone) + "SiteCollectionFeatures.xml";
        public static string SiteLists_FilePath(DataType dataType, bool standalone) => Pnp_Location(dataType, standalone) + "SiteLists.xml";
        public static string TermSets_FilePath(DataType dataType, bool standalone) => Pnp_Location(dataType, standalone) + "TermSets.xml";

        /// <summary>
        /// Search subfolder, resolved through the same root choice; it holds
        /// SearchConfigurations.xml.
        /// </summary>
        public static string Search_Location(DataType dataType, bool standalone) => Get_Xml_Location(dataType, standalone) + $@"Search{S}";
        public static string SearchConfigurations_FilePath(DataType dataType, bool standalone) => Search_Location(dataType, standalone) + "SearchConfigurations.xml";

        /// <summary>
        /// The name is computed on each call from the local clock in yyyyMMdd form, so there is one
        /// file per local calendar day. A run that crosses midnight starts writing to a new file.
        /// </summary>
        public static string FullLog_FilePath() => $"{Log_Location}FullLog_{DateTime.Now:yyyyMMdd}.txt";
        public static string Standalone_FullLog_FilePath() => $"{Standalone_Log_Location}FullLog_{DateTime.Now:yyyyMMdd}.txt";

        /// <summary>
        /// Any DataType other than BuiltIn falls through to the custom store, so a newly added enum
        /// member would also be treated as custom.
        /// </summary>
        private static string Get_Xml_Location(DataType dataType, bool standalone) {
            return dataType switch {
                DataType.BuiltIn => Xml_BuiltIn_Location,
                _ => Xml_Custom_Location(standalone),
            };
        }

        /// <summary>
        /// Standalone custom data lives under roaming RallaVik MIVEREN\Store\; otherwise it lives
        /// under roaming RallaVik DMF\Store\Extensions\MIVEREN\.
        /// </summary>
        private static string Xml_Custom_Location(bool standalone) {
            // Both results end in a separator, which the file-name methods above rely on when they
            // append names with plain concatenation.
            return standalone ? StandaloneAppDataRoamingMiverenStoreLocation : AppData_Roaming_DMF_Store_Extensions_MIVEREN_Location;
        }
    }
}
