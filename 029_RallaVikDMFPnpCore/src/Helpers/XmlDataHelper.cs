/*
 * Loads the master data set from pairs of built-in and custom XML files, and also loads policy
 * settings and licences and describes an installed solution. LoadMasterData reads the built-in set
 * of files first, where a missing file is an error. It then reads the same files from the custom
 * set, where a missing file gives an empty object, and merges the custom data into the built-in
 * object it returns. Which files are read depends on MasterDataType: Menu reads only the UI file,
 * MenuFiltering six files, and any other type the full set without the UI file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Xml.Serialization;
using System.Xml.Linq;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Data;
using RallaVik.DMF.PnpCore.Domain.Licences;
using RallaVik.DMF.PnpCore.Domain.Settings;
using RallaVik.Solutions.Provisioning.Shared.Domain.Data;
using System.Text.RegularExpressions;

namespace RallaVik.DMF.PnpCore.Helpers
{
    public static class XmlDataHelper
    {
        #region Public Methods

        /// <summary>
        /// Loads MasterData for specified masterDataType
        /// </summary>
        /// <param name="masterDataType"></param>
        /// <param name="context"></param>
        /// <returns></returns>
        public static MasterData LoadMasterData(MasterDataType masterDataType,
            FilePathData builtIn, FilePathData custom,
            BaseContext context)
        {
            try
            {
                MasterData builtInMasterData;
                try
                {
                    // Passing builtIn as true here makes any missing built-in file fail the whole
                    // load.
                    builtInMasterData = Load_MasterData(
                        masterDataType, builtIn,
                        true, context);
                }
                catch (Exception ex)
                {
                    throw new ApplicationException("Failed to load built-in Xml data. " + ex.Message, ex);
                }

                MasterData customMasterData;
                try
                {
                    // Custom files are optional: each missing one comes back as an empty object,
                    // so customMasterData is never null and the merge always runs.
                    customMasterData = Load_MasterData(
                        masterDataType, custom,
                        false, context);
                }
                catch (Exception ex)
                {
                    throw new ApplicationException("Failed to load custom Xml data. " + ex.Message, ex);
                }

                try
                {
                    // The built-in instance on which MergeCustomData is called is the one
                    // returned; no new MasterData is built.
                    builtInMasterData.MergeCustomData(customMasterData);
                }
                catch (Exception ex)
                {
                    throw new ApplicationException("Failed to merge built-in and custom Xml data. " + ex.Message, ex);
                }

                return builtInMasterData;
            }
            catch (Exception ex)
            {
                // Every inner failure arrives here already wrapped, so messages nest, e.g.
                // "XmlDataHelper.LoadMasterData failed. Failed to load custom Xml data.
                // DeserialisationHelper.DeserialiseFile(filePath='...') failed. ...", and the
                // inner exception chain is kept.
                throw new ApplicationException("XmlDataHelper.LoadMasterData failed. " + ex.Message, ex);
            }
        }

        /// <summary>
        /// The builtIn flag decides whether missing files are errors and, for some files, whether
        /// the signature is verified.
        /// </summary>
        private static MasterData Load_MasterData(MasterDataType masterDataType,
            FilePathData filePathData,
            bool builtIn, BaseContext context)
        {
            // Menu data needs only the UI file, so no other file is read for this type.
            if (masterDataType == MasterDataType.Menu)
            {
                var uiData = DeserialisationHelper.DeserialiseFile<UIData>(
                    filePathData.UI_FilePath, builtIn, true, context);
                return new MasterData(masterDataType, uiData);
            }

            var packageData = DeserialisationHelper.DeserialiseFile<PackageData>(
                filePathData.Packages_FilePath, builtIn, true, context);
            var ruleUIData = DeserialisationHelper.DeserialiseFile<RuleUIData>(
                filePathData.RuleUI_FilePath, builtIn, true, context);
            // For this file verifySignature is builtIn, so only the built-in copy is verified and
            // a custom copy is read without verification. Term sets, calculated columns, hidden
            // content-type columns and search configurations follow the same rule, while every
            // other file is verified in both sets.
            var siteListContentData = DeserialisationHelper.DeserialiseFile<SiteListContentData>(
                filePathData.SiteListContents_FilePath, builtIn, builtIn, context);
            var siteColumnData = DeserialisationHelper.DeserialiseFile<SiteColumnData>(
                filePathData.SiteColumns_FilePath, builtIn, true, context);
            var siteListData = DeserialisationHelper.DeserialiseFile<SiteListData>(
                filePathData.SiteLists_FilePath, builtIn, true, context);
            var termSetData = DeserialisationHelper.DeserialiseFile<TermSetData>(
                filePathData.TermSets_FilePath, builtIn, builtIn, context);

            // MenuFiltering stops after the six files read so far; the files below are read only
            // for other types.
            if (masterDataType == MasterDataType.MenuFiltering)
                return new MasterData(masterDataType,
                    ruleUIData,
                    packageData,
                    siteListContentData,
                    siteColumnData, siteListData,
                    termSetData);

            // Files are loaded one after another, and the first failure ends the load, so the
            // files after it are not read.
            var deleteSiteListData = DeserialisationHelper.DeserialiseFile<DeleteSiteListData>(
                filePathData.DeleteSiteLists_FilePath, builtIn, true, context);
            var findSiteListData = DeserialisationHelper.DeserialiseFile<FindSiteListData>(
                filePathData.FindSiteList_FilePath, builtIn, true, context);
            var siteCollectionData = DeserialisationHelper.DeserialiseFile<SiteCollectionData>(
                filePathData.SiteCollections_FilePath, builtIn, true, context);
            var siteContentType_AdditionalSettingData = DeserialisationHelper.DeserialiseFile<SiteContentType_AdditionalSettingData>(
                filePathData.SiteContentTypes_AdditionalSettings_FilePath,
                builtIn, true, context);
            var siteListItemData = DeserialisationHelper.DeserialiseFile<SiteListItemData>(
                filePathData.SiteListItems_FilePath, builtIn, true, context);
            var siteListAdditionalSettingData = DeserialisationHelper.DeserialiseFile<SiteListAdditionalSettingData>(
                filePathData.SiteLists_AdditionalSettings_FilePath,
                builtIn, true, context);
            var siteListCalculatedColumnData = DeserialisationHelper.DeserialiseFile<SiteListCalculatedColumnData>(
                filePathData.SiteLists_CalculatedColumns_FilePath,
                builtIn, builtIn, context);
            var siteListColumnDefaultValueData = DeserialisationHelper.DeserialiseFile<SiteListColumnDefaultValueData>(
                filePathData.SiteLists_ColumnDefaultValues_FilePath,
                builtIn, true, context);
            var siteListContentTypeAddColumnData = DeserialisationHelper.DeserialiseFile<SiteListContentTypeAddColumnData>(
                filePathData.SiteLists_ContentTypes_AddColumns_FilePath,
                builtIn, true, context);
            var siteListContentTypeHideColumnData = DeserialisationHelper.DeserialiseFile<SiteListContentTypeHideColumnData>(
                filePathData.SiteLists_CotentTypes_HideColumns_FilePath,
                builtIn, builtIn, context);
            var siteListContentTypeRequiredColumnData = DeserialisationHelper.DeserialiseFile<SiteListContentTypeRequiredColumnData>(
                filePathData.SiteLists_CotentTypes_RequiredColumns_FilePath,
                builtIn, true, context);
            var siteListDeleteContentTypeData = DeserialisationHelper.DeserialiseFile<SiteListDeleteContentTypeData>(
                filePathData.SiteLists_DeleteContentTypes_FilePath,
                builtIn, true, context);
            var siteListDeleteViewData = DeserialisationHelper.DeserialiseFile<SiteListDeleteViewData>(
                filePathData.SiteLists_DeleteViews_FilePath,
                builtIn, true, context);
            var siteData = DeserialisationHelper.DeserialiseFile<SiteData>(
                filePathData.Sites_FilePath,
                builtIn, true, context);
            var teamData = DeserialisationHelper.DeserialiseFile<TeamData>(
                filePathData.Teams_FilePath,
                builtIn, true, context);
            var channelData = DeserialisationHelper.DeserialiseFile<ChannelData>(
                filePathData.Channels_FilePath,
                builtIn, true, context);
            var siteContentTypeData = DeserialisationHelper.DeserialiseFile<SiteContentTypeData>(
                filePathData.SiteContentTypes_FilePath,
                builtIn, true, context);
            var siteCollectionFeatureData = DeserialisationHelper.DeserialiseFile<SiteCollectionFeatureData>(
                filePathData.SiteCollectionFeatures_FilePath,
                builtIn, true, context);
            var searchConfigurationsData = DeserialisationHelper.DeserialiseFile<SearchConfigurationsData>(
               filePathData.SearchConfigurations_FilePath,
               builtIn, builtIn, context);

            return new MasterData(masterDataType,
                ruleUIData,
                packageData,
                deleteSiteListData,
                findSiteListData,
                siteCollectionData,
                siteContentType_AdditionalSettingData,
                siteListContentData,
                siteListItemData,
                siteListAdditionalSettingData,
                siteListCalculatedColumnData,
                siteListColumnDefaultValueData,
                siteListContentTypeAddColumnData,
                siteListContentTypeHideColumnData,
                siteListContentTypeRequiredColumnData,
                siteListDeleteContentTypeData,
                siteListDeleteViewData,
                siteData,
                teamData,
                channelData,
                siteColumnData,
                siteContentTypeData,
                siteCollectionFeatureData,
                siteListData, termSetData,
                searchConfigurationsData);
        }

        #endregion

        /// <summary>
        /// Passes both arguments straight on to LicenceHelper.GetLicences.
        /// </summary>
        internal static List<Licence> LoadLicences(string licenceDirectory, BaseContext context)
        {
            return LicenceHelper.GetLicences(licenceDirectory, context);
        }

        /// <summary>
        /// Loads PolicySettings first from custom folder. If the custom file is present and populated,
        /// the contents of the custom file will be used. Otherwise
        /// the contents of the built-in file will be used.
        /// </summary>
        /// <param name="builtInFilePath"></param>
        /// <param name="customFilePath"></param>
        /// <returns></returns>
        public static PolicySettings LoadPolicySettings(string builtInFilePath, string customFilePath)
        {
            // A missing custom file gives a new PolicySettings rather than null, so the
            // IsPopulated check always has an object. Signatures are not verified, and no
            // diagnostics are written because the context is null.
            var policySettings = DeserialisationHelper.DeserialiseFile<PolicySettings>(
                customFilePath, false, false, null);
            
            if (policySettings.IsPopulated)
                return policySettings;

            // Unlike the custom read, a missing built-in file here ends in an
            // ApplicationException.
            return DeserialisationHelper.DeserialiseFile<PolicySettings>(
                builtInFilePath, true, false, null);
        }

        /// <summary>
        /// The support file is read like a custom file: when it is absent, an empty PolicySettings
        /// comes back instead of an error.
        /// </summary>
        public static PolicySettings Load_Support_PolicySettings(string supportFilePath)
        {
            return DeserialisationHelper.DeserialiseFile<PolicySettings>(
                supportFilePath, false, false, null);
        }

        /// <summary>
        /// Any value not listed in the switch maps to "Unknown".
        /// </summary>
        internal static string DataTypeToString(DataType dataType)
        {
            switch (dataType)
            {
                case DataType.BuiltIn: return "Built-in";
                case DataType.Custom: return "Custom";
                case DataType.Builtin_And_Custom: return "Built-in replaced by Custom";
                case DataType.Support: return "Support";
                case DataType.Builtin_And_Custom_And_Solution: return "Built-in merged with Custom";
                default: return "Unknown";
            }

        }

        // Attempts to determine the SP Solution's name and version
        public static bool TryGetSolutionDetails(FileInfo fileInfo, BaseContext context, out string solutionDetails)
        {
            const string DefaultSolutionDetails = "Custom Solution Present";

            try
            {
                // False is returned only here, for a null or nonexistent file; every other path,
                // failures included, returns true with some text.
                if (fileInfo == null || !fileInfo.Exists) {
                    solutionDetails = null;
                    return false;
                }

                // Only the root element's first attribute is looked at; when the root has no
                // attributes, attrs is null and the default text is used.
                var attrs = XDocument.Parse(File.ReadAllText(fileInfo.FullName)).Root?.FirstAttribute;

                // The value must parse as a decimal under the current culture, so "1.5" passes
                // where '.' is the decimal separator, while "1.0.2" falls back to the default
                // text.
                if (string.IsNullOrWhiteSpace(attrs?.Name?.LocalName) || string.IsNullOrWhiteSpace(attrs?.Value) || !decimal.TryParse(attrs.Value, out var version))
                {
                    solutionDetails = DefaultSolutionDetails;
                    return true;
                }

                // For example, with an attribute named My_Solution_Version, removing "version" in
                // any casing leaves "My_Solution_". TrimEnd drops the trailing underscore and the
                // remaining one becomes a hyphen, giving "My-Solution".
                string name = Regex.Replace(attrs.Name.LocalName, Regex.Escape("version"), string.Empty, RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(500)).TrimEnd('_').Replace("_", "-");

                // A decimal keeps its scale, so the value 1.50 prints as v1.50, giving "Solution:
                // My-Solution v1.50".
                solutionDetails = $"Solution: {name} v{version}";
                
                return true;
            }
            catch (Exception ex)
            {
                // Read or parse errors such as malformed XML are logged when a context is given,
                // and they are reported through the default text rather than as a failure.
                context?.DiagnosticsAppendLine(MethodBase.GetCurrentMethod().Name + " failed: " + ex.Message);
                solutionDetails = DefaultSolutionDetails;
                return true;
            }
        }

    }
}
