/*
 * Holds one kind of provisioning master data as lookups keyed by each item's Key, and merges a
 * second, custom set of the same data into it in place. The constructor used decides which lookups
 * are filled. The MasterDataType chosen at construction decides which of those lookups
 * MergeCustomData combines. Callers check the Contains methods before the Get methods, because the
 * getters index the dictionaries directly and throw on a missing key. The package and menu helpers
 * at the end validate keys and throw descriptive exceptions, so a bad package or option key
 * surfaces as an argument or provisioning error rather than a bare lookup failure.
 */
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Components;
using RallaVik.DMF.PnpCore.Domain.Rule;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.Solutions.Provisioning.Shared.Domain.Data;
using System;
using System.Collections.Generic;
using System.Linq;

namespace RallaVik.DMF.PnpCore.Domain.Data
{
    /// <summary>
    /// Dictionary fields that the chosen constructor leaves unset stay null. A Contains or Get call
    /// on such a field, or a merge that reads it, then fails with a NullReferenceException. For
    /// example, an instance built from UIData alone can serve menus but not package lookups.
    /// </summary>
    public class MasterData : CommonMerge
    {
        /// <summary>
        /// Fixed at construction and read by MergeCustomData to pick which groups of data to merge.
        /// </summary>
        public MasterDataType MasterDataType { get; private set; }
        /// <summary>
        /// Set only by the UIData constructor, and read by the Menu merge and by GetUIOption.
        /// </summary>
        public UIData UIData { get; private set; }
        /// <summary>
        /// Set by the two constructors that take RuleUIData; its filters are merged and reordered
        /// during menu-filtering merges.
        /// </summary>
        public RuleUIData RuleUIData { get; private set; }

        /// <summary>
        /// Keyed by package Key with the default string comparer, so lookups here are
        /// case-sensitive, unlike the case-insensitive matching in GetUIOption.
        /// </summary>
        private Dictionary<string, Package> PackagesHash { get; set; }
        /// <summary>
        /// Only the full constructor fills the component lookups from here on, except
        /// SiteListContents, SiteColumns, SiteLists and TermSets, which the rule constructor also
        /// fills.
        /// </summary>
        private Dictionary<string, ComponentDeleteSiteLists> DeleteSiteListsHash { get; set; }
        private Dictionary<string, ComponentFindSiteList> FindSiteListHash { get; set; }
        private Dictionary<string, ComponentSiteCollections> SiteCollectionsHash { get; set; }
        private Dictionary<string, ComponentSiteContentTypesAdditionalSettings> SiteContentTypesAdditionalSettingsHash { get; set; }
        private Dictionary<string, ComponentSiteListContents> SiteListContentsHash { get; set; }
        private Dictionary<string, ComponentSiteListItems> SiteListItemsHash { get; set; }
        private Dictionary<string, ComponentSiteListsAdditionalSettings> SiteListsAdditionalSettingsHash { get; set; }
        private Dictionary<string, ComponentSiteListsCalculatedColumns> SiteListsCalculatedColumnsHash { get; set; }
        private Dictionary<string, ComponentSiteListsColumnDefaultValues> SiteListsColumnDefaultValuesHash { get; set; }
        private Dictionary<string, ComponentSiteListsContentTypesAddColumns> SiteListsContentTypesAddColumnsHash { get; set; }
        private Dictionary<string, ComponentSiteListsContentTypesHideColumns> SiteListsContentTypesHideColumnsHash { get; set; }
        private Dictionary<string, ComponentSiteListsContentTypesRequiredColumns> SiteListsContentTypesRequiredColumnsHash { get; set; }
        private Dictionary<string, ComponentSiteListsDeleteContentTypes> SiteListsDeleteContentTypesHash { get; set; }
        private Dictionary<string, ComponentSiteListsDeleteViews> SiteListsDeleteViewsHash { get; set; }
        private Dictionary<string, ComponentSites> SitesHash { get; set; }
        private Dictionary<string, ComponentTeams> TeamsHash { get; set; }
        private Dictionary<string, ComponentChannels> ChannelsHash { get; set; }
        private Dictionary<string, ComponentSiteColumns> SiteColumnsHash { get; set; }
        private Dictionary<string, ComponentSiteContentTypes> SiteContentTypesHash { get; set; }
        private Dictionary<string, ComponentSiteCollectionFeatures> SiteCollectionFeaturesHash { get; set; }
        private Dictionary<string, ComponentSiteLists> SiteListsHash { get; set; }
        private Dictionary<string, ComponentTermSets> TermSetsHash { get; set; }
        private Dictionary<string, ComponentSearchConfigurations> SearchConfigurationsHash { get; set; }

        /// <summary>
        /// Base constructor that every other overload chains to; it sets only the type and leaves
        /// all lookups and UI data null.
        /// </summary>
        public MasterData(MasterDataType masterDataType)
        {
            MasterDataType = masterDataType;
        }

        /// <summary>
        /// Used for menu data: only UIData is set, so the package and component lookups stay null.
        /// </summary>
        public MasterData(MasterDataType masterDataType, UIData uiData) : this(masterDataType)
        {
            this.UIData = uiData;
        }

        /// <summary>
        /// Builds only the package lookup. ToDictionary throws ArgumentException if two packages
        /// share a Key and ArgumentNullException if a Key is null.
        /// </summary>
        public MasterData(MasterDataType masterDataType, PackageData packageData) : this(masterDataType)
        {
            this.PackagesHash = packageData.Packages.ToDictionary(package => package.Key, p => p);
        }

        /// <summary>
        /// Fills the rule UI data, the packages and the four component lookups that
        /// MergeMenuFilteringData merges, which is the set a MenuFiltering instance needs.
        /// </summary>
        public MasterData(MasterDataType masterDataType, RuleUIData ruleUIData, PackageData packageData, SiteListContentData siteListContentData, SiteColumnData siteColumnData, SiteListData siteListData, TermSetData termSetData) : this(masterDataType)
        {
            this.RuleUIData = ruleUIData;

            this.PackagesHash = packageData.Packages.ToDictionary(package => package.Key, p => p);

            // Duplicate component keys within one data set make ToDictionary throw, so each source
            // must have unique keys.
            this.SiteListContentsHash = siteListContentData.Components.ToDictionary(component => component.Key, c => c);
            this.SiteColumnsHash = siteColumnData.Components.ToDictionary(component => component.Key, c => c);
            this.SiteListsHash = siteListData.Components.ToDictionary(component => component.Key, c => c);
            this.TermSetsHash = termSetData.Components.ToDictionary(component => component.Key, c => c);
        }

        /// <summary>
        /// Chains to the rule constructor for the packages and the four shared lookups, then fills
        /// the remaining component lookups, which is the set MergePackageProcessingData needs.
        /// SiteListContentData, SiteColumnData, SiteListData and TermSetData are used only by the
        /// chained call.
        /// </summary>
        public MasterData(MasterDataType masterDataType, RuleUIData ruleUIData, PackageData packageData, DeleteSiteListData deleteSiteListsData, FindSiteListData findSiteListData, SiteCollectionData siteCollectionData, SiteContentType_AdditionalSettingData siteContentType_AdditionalSettingData, SiteListContentData siteListContentData, SiteListItemData siteListItemData, SiteListAdditionalSettingData siteList_AdditionalSettingData, SiteListCalculatedColumnData siteList_CalculatedColumnData, SiteListColumnDefaultValueData siteList_ColumnDefaultValueData, SiteListContentTypeAddColumnData siteList_ContentType_AddColumnData, SiteListContentTypeHideColumnData siteList_ContentType_HideColumnData, SiteListContentTypeRequiredColumnData siteList_ContentType_RequiredColumnData, SiteListDeleteContentTypeData siteList_DeleteContentTypeData, SiteListDeleteViewData siteList_DeleteViewData, SiteData siteData, TeamData teamData, ChannelData channelData, SiteColumnData siteColumnData, SiteContentTypeData siteContentTypeData, SiteCollectionFeatureData siteCollectionFeatureData, SiteListData siteListData, TermSetData termSetData, SearchConfigurationsData searchConfigurationsData) : this(masterDataType, ruleUIData, packageData, siteListContentData, siteColumnData, siteListData, termSetData)
        {
            this.DeleteSiteListsHash = deleteSiteListsData.Components.ToDictionary(component => component.Key, c => c);
            this.FindSiteListHash = findSiteListData.Components.ToDictionary(component => component.Key, c => c);
            this.SiteCollectionsHash = siteCollectionData.Components.ToDictionary(component => component.Key, c => c);
            this.SiteContentTypesAdditionalSettingsHash = siteContentType_AdditionalSettingData.Components.ToDictionary(component => component.Key, c => c);
            this.SiteListsAdditionalSettingsHash = siteList_AdditionalSettingData.Components.ToDictionary(component => component.Key, c => c);
            this.SiteListsCalculatedColumnsHash = siteList_CalculatedColumnData.Components.ToDictionary(component => component.Key, c => c);
            this.SiteListsColumnDefaultValuesHash = siteList_ColumnDefaultValueData.Components.ToDictionary(component => component.Key, c => c);
            this.SiteListsContentTypesAddColumnsHash = siteList_ContentType_AddColumnData.Components.ToDictionary(component => component.Key, c => c);
            this.SiteListsContentTypesHideColumnsHash = siteList_ContentType_HideColumnData.Components.ToDictionary(component => component.Key, c => c);
            this.SiteListsContentTypesRequiredColumnsHash = siteList_ContentType_RequiredColumnData.Components.ToDictionary(component => component.Key, c => c);
            this.SiteListsDeleteContentTypesHash = siteList_DeleteContentTypeData.Components.ToDictionary(component => component.Key, c => c);
            this.SiteListsDeleteViewsHash = siteList_DeleteViewData.Components.ToDictionary(component => component.Key, c => c);
            this.SiteListItemsHash = siteListItemData.Components.ToDictionary(component => component.Key, c => c);
            this.SitesHash = siteData.Components.ToDictionary(component => component.Key, c => c);
            this.TeamsHash = teamData.Components.ToDictionary(component => component.Key, c => c);
            this.ChannelsHash = channelData.Components.ToDictionary(component => component.Key, c => c);
            this.SiteContentTypesHash = siteContentTypeData.Components.ToDictionary(component => component.Key, c => c);
            this.SiteCollectionFeaturesHash = siteCollectionFeatureData.Components.ToDictionary(component => component.Key, c => c);
            this.SearchConfigurationsHash = searchConfigurationsData.Components.ToDictionary(component => component.Key, c => c);
        }

        /// <summary>
        /// Each Contains method checks one lookup by exact, case-sensitive key and is the guard for
        /// the matching Get method.
        /// </summary>
        public bool ContainsPackage(string packageKey)
        {
            return this.PackagesHash.ContainsKey(packageKey);
        }

        public bool ContainsDeleteSiteLists(string componentKey)
        {
            return this.DeleteSiteListsHash.ContainsKey(componentKey);
        }

        public bool ContainsFindSiteList(string componentKey)
        {
            return this.FindSiteListHash.ContainsKey(componentKey);
        }

        public bool ContainsSiteCollections(string componentKey)
        {
            return this.SiteCollectionsHash.ContainsKey(componentKey);
        }

        public bool ContainsSiteContentTypesAdditionalSettings(string componentKey)
        {
            return this.SiteContentTypesAdditionalSettingsHash.ContainsKey(componentKey);
        }

        public bool ContainsSiteListContents(string componentKey)
        {
            return this.SiteListContentsHash.ContainsKey(componentKey);
        }

        public bool ContainsSiteListItems(string componentKey)
        {
            return this.SiteListItemsHash.ContainsKey(componentKey);
        }

        public bool ContainsSiteListsAdditionalSettings(string componentKey)
        {
            return this.SiteListsAdditionalSettingsHash.ContainsKey(componentKey);
        }

        public bool ContainsSiteListsCalculatedColumns(string componentKey)
        {
            return this.SiteListsCalculatedColumnsHash.ContainsKey(componentKey);
        }

        public bool ContainsSiteListsColummnDefaultValues(string componentKey)
        {
            return this.SiteListsColumnDefaultValuesHash.ContainsKey(componentKey);
        }

        public bool ContainsSiteListsContentTypesAddColumns(string componentKey)
        {
            return this.SiteListsContentTypesAddColumnsHash.ContainsKey(componentKey);
        }

        public bool ContainsSiteListsContentTypesHideColumns(string componentKey)
        {
            return this.SiteListsContentTypesHideColumnsHash.ContainsKey(componentKey);
        }

        public bool ContainsSiteListsContentTypesRequiredColumns(string componentKey)
        {
            return this.SiteListsContentTypesRequiredColumnsHash.ContainsKey(componentKey);
        }

        public bool ContainsSiteListsDeleteContentTypes(string componentKey)
        {
            return this.SiteListsDeleteContentTypesHash.ContainsKey(componentKey);
        }

        public bool ContainsSiteListsDeleteViews(string componentKey)
        {
            return this.SiteListsDeleteViewsHash.ContainsKey(componentKey);
        }

        public bool ContainsSites(string componentKey)
        {
            return this.SitesHash.ContainsKey(componentKey);
        }

        public bool ContainsTeams(string componentKey)
        {
            return this.TeamsHash.ContainsKey(componentKey);
        }

        public bool ContainsChannels(string componentKey)
        {
            return this.ChannelsHash.ContainsKey(componentKey);
        }

        public bool ContainsSiteColumns(string componentKey)
        {
            return this.SiteColumnsHash.ContainsKey(componentKey);
        }

        public bool ContainsSiteContentTypes(string componentKey)
        {
            return this.SiteContentTypesHash.ContainsKey(componentKey);
        }

        public bool ContainsSiteCollectionFeatures(string componentKey)
        {
            return this.SiteCollectionFeaturesHash.ContainsKey(componentKey);
        }

        public bool ContainsSiteLists(string componentKey)
        {
            return this.SiteListsHash.ContainsKey(componentKey);
        }

        public bool ContainsTermSets(string componentKey)
        {
            return this.TermSetsHash.ContainsKey(componentKey);
        }

        public bool ContainsSearchConfigurations(string componentKey)
        {
            return this.SearchConfigurationsHash.ContainsKey(componentKey);
        }

        /// <summary>
        /// Returns a new list, so callers can add or remove entries without touching the lookup,
        /// though the packages in it are the same objects; the order is the dictionary's
        /// enumeration order, not a sort.
        /// </summary>
        public List<Package> GetPackages()
        {
            return this.PackagesHash.Values.ToList();
        }

        /// <summary>
        /// Indexes directly and throws KeyNotFoundException on an unknown key; the helpers below
        /// call ContainsPackage first so callers get an ArgumentException instead.
        /// </summary>
        private Package GetPackage(string packageKey)
        {
            return this.PackagesHash[packageKey];
        }

        /// <summary>
        /// Returns the component content type collection
        /// </summary>
        public List<ComponentSiteContentTypes> Get_All_Component_ContentTypes()
        {
            return this.SiteContentTypesHash.Values.ToList();
        }

        /// <summary>
        /// Each Get method below indexes its lookup directly, so an unknown key throws
        /// KeyNotFoundException; check with the matching Contains method first.
        /// </summary>
        public ComponentDeleteSiteLists GetDeleteSiteLists(string componentKey)
        {
            return this.DeleteSiteListsHash[componentKey];
        }

        public ComponentFindSiteList GetFindSiteList(string componentKey)
        {
            return this.FindSiteListHash[componentKey];
        }

        public ComponentSiteCollections GetSiteCollections(string componentKey)
        {
            return this.SiteCollectionsHash[componentKey];
        }

        public ComponentSiteContentTypesAdditionalSettings GetSiteContentTypesAdditionalSettings(string componentKey)
        {
            return this.SiteContentTypesAdditionalSettingsHash[componentKey];
        }

        public ComponentSiteListContents GetSiteListContents(string componentKey)
        {
            return this.SiteListContentsHash[componentKey];
        }

        public ComponentSiteListItems GetSiteListItems(string componentKey)
        {
            return this.SiteListItemsHash[componentKey];
        }

        public ComponentSiteListsAdditionalSettings GetSiteListsAdditionalSettings(string componentKey)
        {
            return this.SiteListsAdditionalSettingsHash[componentKey];
        }

        public ComponentSiteListsCalculatedColumns GetSiteListsCalculatedColumns(string componentKey)
        {
            return this.SiteListsCalculatedColumnsHash[componentKey];
        }

        public ComponentSiteListsColumnDefaultValues GetSiteListsColumnDefaultValues(string componentKey)
        {
            return this.SiteListsColumnDefaultValuesHash[componentKey];
        }

        public ComponentSiteListsContentTypesAddColumns GetSiteListsContentTypesAddColumns(string componentKey)
        {
            return this.SiteListsContentTypesAddColumnsHash[componentKey];
        }

        public ComponentSiteListsContentTypesHideColumns GetSiteListsContentTypesHideColumns(string componentKey)
        {
            return this.SiteListsContentTypesHideColumnsHash[componentKey];
        }

        public ComponentSiteListsContentTypesRequiredColumns GetSiteListsContentTypesRequiredColumns(string componentKey)
        {
            return this.SiteListsContentTypesRequiredColumnsHash[componentKey];
        }

        public ComponentSiteListsDeleteContentTypes GetSiteListsDeleteContentTypes(string componentKey)
        {
            return this.SiteListsDeleteContentTypesHash[componentKey];
        }

        public ComponentSiteListsDeleteViews GetSiteListsDeleteViews(string componentKey)
        {
            return this.SiteListsDeleteViewsHash[componentKey];
        }

        public ComponentSites GetSites(string componentKey)
        {
            return this.SitesHash[componentKey];
        }

        public ComponentTeams GetTeams(string componentKey)
        {
            return this.TeamsHash[componentKey];
        }

        public ComponentChannels GetChannels(string componentKey)
        {
            return this.ChannelsHash[componentKey];
        }

        public ComponentSiteColumns GetSiteColumns(string componentKey)
        {
            return this.SiteColumnsHash[componentKey];
        }

        public ComponentSiteContentTypes GetSiteContentTypes(string componentKey)
        {
            return this.SiteContentTypesHash[componentKey];
        }

        public ComponentSiteCollectionFeatures GetSiteCollectionFeatures(string componentKey)
        {
            return this.SiteCollectionFeaturesHash[componentKey];
        }

        public ComponentSiteLists GetSiteLists(string componentKey)
        {
            return this.SiteListsHash[componentKey];
        }

        public ComponentTermSets GetTermSets(string componentKey)
        {
            return this.TermSetsHash[componentKey];
        }

        public ComponentSearchConfigurations GetSearchConfigurations(string componentKey)
        {
            return this.SearchConfigurationsHash[componentKey];
        }

        /// <summary>
        /// Merges customData into this instance in place. customData must have been built with a
        /// constructor that fills the same lookups as this one, since each branch reads the
        /// matching fields from both instances.
        /// </summary>
        internal void MergeCustomData(MasterData customData)
        {
            switch (this.MasterDataType)
            {
                // Any type without a branch here merges nothing.
                default:
                    break;

                case MasterDataType.Menu:
                    this.MergeMenuData(customData);
                    break;

                case MasterDataType.MenuFiltering:
                    this.MergeMenuFilteringData(customData);
                    break;

                // Package processing also needs the rule, package and shared component data, so it
                // runs the menu-filtering merge before merging the remaining component lookups.
                case MasterDataType.PackageProcessing:
                    this.MergeMenuFilteringData(customData);
                    this.MergePackageProcessingData(customData);
                    break;
            }
        }

        private void MergeMenuData(MasterData customData)
        {
            // Needs UIData on both instances, and only the UIData constructor sets it.
            this.UIData.MergeCustomData(customData.UIData);
        }

        private void MergeMenuFilteringData(MasterData customData)
        {
            // Rule data is merged first so that the reordering below also covers the custom rules.
            this.RuleUIData.MergeCustomData(customData.RuleUIData);

            foreach (var filter in this.RuleUIData.Filters)
            {
                // Custom rules get key 1 and all others key 2, so custom rules come first, and
                // each group is then ordered by SortOrder. For example, rules (standard, 1),
                // (custom, 5), (standard, 0) become (custom, 5), (standard, 0), (standard, 1). The
                // sorted result replaces the list with a new one.
                filter.FilterRules = filter.FilterRules.OrderBy(detect => detect.DataType == DataType.Custom ? 1 : 2).ThenBy(detect => detect.SortOrder).ToList();
            }

            // Requires customData.PackagesHash to be set, and only the constructors taking
            // PackageData set it.
            foreach (var keyValuePair in customData.PackagesHash)
            {
                if (this.PackagesHash.ContainsKey(keyValuePair.Key))
                {
                    // A package present in both sets is merged into the existing object, which
                    // keeps its entry in this lookup.
                    this.PackagesHash[keyValuePair.Key].MergeCustomData(keyValuePair.Value);
                }
                else
                {
                    // A package found only in the custom set is tagged Custom and the same object
                    // is added here, so the custom instance is changed as well.
                    keyValuePair.Value.DataType = DataType.Custom;
                    this.PackagesHash.Add(keyValuePair.Key, keyValuePair.Value);
                }
            }

            // The inherited Merge combines each pair of lookups; these four are the ones the rule
            // constructor fills.
            this.Merge(this.SiteListContentsHash, customData.SiteListContentsHash);
            this.Merge(this.SiteColumnsHash, customData.SiteColumnsHash);
            this.Merge(this.SiteListsHash, customData.SiteListsHash);
            this.Merge(this.TermSetsHash, customData.TermSetsHash);
        }

        /// <summary>
        /// Covers the lookups that only the full constructor fills. SiteListContents, SiteColumns,
        /// SiteLists and TermSets are not repeated because MergeMenuFilteringData has already
        /// merged them on this path.
        /// </summary>
        private void MergePackageProcessingData(MasterData customData)
        {
            Merge(DeleteSiteListsHash, customData.DeleteSiteListsHash);
            Merge(FindSiteListHash, customData.FindSiteListHash);
            Merge(SiteCollectionsHash, customData.SiteCollectionsHash);
            Merge(SiteContentTypesAdditionalSettingsHash, customData.SiteContentTypesAdditionalSettingsHash);

            Merge(SiteListItemsHash, customData.SiteListItemsHash);
            Merge(SiteListsAdditionalSettingsHash, customData.SiteListsAdditionalSettingsHash);
            Merge(SiteListsCalculatedColumnsHash, customData.SiteListsCalculatedColumnsHash);
            Merge(SiteListsColumnDefaultValuesHash, customData.SiteListsColumnDefaultValuesHash);
            Merge(SiteListsContentTypesAddColumnsHash, customData.SiteListsContentTypesAddColumnsHash);
            Merge(SiteListsContentTypesHideColumnsHash, customData.SiteListsContentTypesHideColumnsHash);
            Merge(SiteListsContentTypesRequiredColumnsHash, customData.SiteListsContentTypesRequiredColumnsHash);
            Merge(SiteListsDeleteContentTypesHash, customData.SiteListsDeleteContentTypesHash);
            Merge(SiteListsDeleteViewsHash, customData.SiteListsDeleteViewsHash);
            Merge(SitesHash, customData.SitesHash);
            Merge(TeamsHash, customData.TeamsHash);
            Merge(ChannelsHash, customData.ChannelsHash);
            Merge(SiteContentTypesHash, customData.SiteContentTypesHash);
            Merge(SiteCollectionFeaturesHash, customData.SiteCollectionFeaturesHash);

            Merge(SearchConfigurationsHash, customData.SearchConfigurationsHash);
        }

        /// <summary>
        /// Finds the menu option that belongs to a package, matching the menu key, package key and
        /// option key case-insensitively against UIData.
        /// </summary>
        internal UIOption GetUIOption(UIMenu menu, string packageKey, string optionKey)
        {
            foreach (var menus in this.UIData.Menus)
            {
                // Only the Key of the menu parameter is compared; if several menus share that key,
                // each one is searched in turn.
                if (menu.Key.Equals(menus.Key, StringComparison.OrdinalIgnoreCase))
                {
                    // Where is lazy, so Count and First each run the filter again over the menu's
                    // options.
                    var existMenusOption = menus.Options.Where(option => option.PackageKey.Equals(packageKey, StringComparison.OrdinalIgnoreCase) && option.Key.Equals(optionKey, StringComparison.OrdinalIgnoreCase));
                    // A menu with zero or several matching options is skipped rather than failing,
                    // so the search moves on to any later menu with the same key. If no menu
                    // yields exactly one match, the loop ends and the exception below is thrown.
                    if (existMenusOption.Count() == 1)
                    {
                        return existMenusOption.First();
                    }
                }
            }

            // The message names this method through reflection and points to the HasMenus
            // attribute for packages used without menus.
            throw new ProvisioningException($"Failed to find '{optionKey}' UIOption in MasterData.{System.Reflection.MethodBase.GetCurrentMethod().Name} method.\nIf using the API then add HasMenus=\"0\" attribute to the '{packageKey}' Package element in Packages.xml file.");
        }

        /// <summary>
        /// Checks run in order, first a blank key and then an unknown key, each with its own
        /// exception, before the lookup that would otherwise throw KeyNotFoundException.
        /// </summary>
        internal Package GetPackageProperties(string packageKey)
        {
            // Whitespace-only keys are rejected along with null and empty ones.
            if (string.IsNullOrWhiteSpace(packageKey))
            {
                throw new ArgumentNullException(nameof(packageKey), "The package key is null or empty");
            }

            if (!ContainsPackage(packageKey))
            {
                throw new ArgumentException($"Unknown '{packageKey}' package key", nameof(packageKey));
            }

            var package = GetPackage(packageKey);

            return package;
        }

        /// <summary>
        /// Returns the single option with the given key from a package. It first checks that both
        /// keys are non-blank, that the package exists, that the option occurs exactly once and
        /// that it has at least one component.
        /// </summary>
        internal PackageOption GetPackageOption(string packageKey, string optionKey)
        {
            if (string.IsNullOrWhiteSpace(packageKey))
            {
                throw new ArgumentNullException(nameof(packageKey), "The package key is null or empty for the selected menu option");
            }

            if (string.IsNullOrWhiteSpace(optionKey))
            {
                throw new ArgumentNullException(nameof(optionKey), "The option key is null or empty for the selected menu option");
            }

            if (!ContainsPackage(packageKey))
            {
                throw new ArgumentException($"Unknown '{packageKey}' package key specified for '{optionKey}' option key", nameof(packageKey));
            }

            // The package returns a sequence of matches rather than one option, so the checks
            // below can tell a missing option from a repeated one.
            var packageOptions = this.GetPackage(packageKey).GetPackageOption(optionKey);

            if (!packageOptions.Any())
            {
                throw new ArgumentException($"The '{packageKey}' package does not contain the '{optionKey}' option key", nameof(packageKey));
            }

            // Two entries with the same option key are treated as a data error rather than picking
            // either one.
            if (packageOptions.Count() > 1)
            {
                throw new ArgumentException($"The '{packageKey}' package contain the same '{optionKey}' option key more than once", nameof(packageKey));
            }

            var packageOption = packageOptions.First();

            // An option with no components is rejected too, so any option this method returns has
            // at least one component.
            if (!packageOption.PackageComponents.Any())
            {
                throw new ArgumentException($"The '{packageKey}' package contains an option with '{optionKey}' option key that contains zero components", nameof(packageKey));
            }

            return packageOption;
        }

    }
}
