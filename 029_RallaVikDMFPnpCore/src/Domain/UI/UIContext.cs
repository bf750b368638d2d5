/*
 * Narrows one menu item's list of provisioning options to those that fit the current SharePoint
 * target, then sorts what is left. The constructor only stores settings. Load must run first,
 * because it fills the master data, filter rules and licences that the filters read. Each Filter*
 * method builds a new list of passing options, writes the dropped ones to diagnostics and replaces
 * MenuItem.Options, so each filter sees only what earlier filters kept and the order of calls
 * changes the result. The two site-template filters share one lazily fetched web, and the
 * prerequisite filter caches its remote lookups for the length of one call.
 */
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Components;
using RallaVik.DMF.PnpCore.Domain.Data;
using RallaVik.DMF.PnpCore.Domain.Discrepancy;
using RallaVik.DMF.PnpCore.Domain.Licences;
using RallaVik.DMF.PnpCore.Domain.MV;
using RallaVik.DMF.PnpCore.Domain.PnP;
using RallaVik.DMF.PnpCore.Domain.Rule;
using RallaVik.DMF.PnpCore.Domain.Csom;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Interfaces;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using SiteList = RallaVik.DMF.PnpCore.Domain.PnP.SiteList;

namespace RallaVik.DMF.PnpCore.Domain.UI
{
    public class UIContext : BaseContext
    {
        #region Common
        /// <summary>
        /// Holds whatever Clone returns for the menu passed in. Every filter reassigns Options on
        /// this instance.
        /// </summary>
        public readonly UIMenu MenuItem;
        /// <summary>
        /// Set only by Load, and only when the configuration check reports Custom; otherwise it
        /// stays null.
        /// </summary>
        public string CustomSolutionDetails { get; private set; }
        /// <summary>
        /// Filled by Load only for a Create menu at web-application scope on Office 365 SharePoint
        /// when the user is a tenant administrator; otherwise it stays an empty list.
        /// </summary>
        public List<RallaVik.Solutions.Provisioning.Shared.Domain.SP.SpHubSite> SpHubSites = new List<RallaVik.Solutions.Provisioning.Shared.Domain.SP.SpHubSite>();
        /// <summary>
        /// Replaced in Load by the filter groups from master data; FindFilterRule scans them in
        /// list order. Before Load it is empty, so no rule can match.
        /// </summary>
        private List<Filter> Filters { get; set; } = new List<Filter>();
        /// <summary>
        /// Read from the licence directory in Load. An empty list selects the no-licence branch in
        /// FilterOptionsBasedOnLicences.
        /// </summary>
        private List<Licence> Licences { get; set; } = new List<Licence>();
        private readonly string _licenceDirectory;
        private readonly string _configurationSourceDirectory;
        /// <summary>
        /// Fetched by whichever site-template filter runs first and reused by the other, so the web
        /// is requested at most once per context.
        /// </summary>
        private CsomWeb _currentSite;

        public UIContext(
            bool standalone
            , string standaloneLicenceDirectory
            , string hostApplicationName
            , string hostApplicationVersion
            , string pnpVersion
            , UIMenu menuItem
            , SpItem spItem
            , FilePathData builtInFilePathData
            , FilePathData customFilePathData
            , string licenceDirectory
            , string diagnosticsDirectory
            , string configurationSourceDirectory
            , IClientContextFactory clientContextFactory
            , IHttpClientFactory httpClientFactory
            )
            : base(
                  standalone
                  , standaloneLicenceDirectory
                  , hostApplicationName
                  , hostApplicationVersion
                  , pnpVersion
                  , spItem
                  , builtInFilePathData
                  , customFilePathData
                  , diagnosticsDirectory
                  , clientContextFactory
                  , httpClientFactory
                  )

        {
            // Filters replace Options on MenuItem instead of editing the menu object passed in.
            MenuItem = menuItem.Clone();
            _licenceDirectory = licenceDirectory;
            _configurationSourceDirectory = configurationSourceDirectory;
        }

        /// <summary>
        /// LoadBase runs first because the later steps read base members such as SharePointVersion,
        /// SpItem, HttpClientHelper and IsTenantAdministrator. Any failure is wrapped in a
        /// ProvisioningException that keeps the inner exception.
        /// </summary>
        public void Load()
        {
            try
            {
                LoadBase();

                DiagnosticsAddMinorDivider();
                DiagnosticsAppendLine("SharePoint Version: " + SharePointHelper.SpVersionTypeToString(SharePointVersion));
                DiagnosticsAddMinorDivider();
                DiagnosticsAppendLine("Load Data");
                // Master data is loaded for the MenuFiltering type from both the built-in and
                // custom paths, and the rule filters are taken from it. This is why
                // FilterOptionsBasedOnRules and FilterOptionsBasedOnLicences depend on Load having
                // succeeded.
                MasterData = XmlDataHelper.LoadMasterData(MasterDataType.MenuFiltering, BuiltIn_FilePathData, CustomFilePathData, this);
                Filters = MasterData.RuleUIData.Filters;
                Licences = XmlDataHelper.LoadLicences(_licenceDirectory, this);
                DiagnosticsAppendLineIndented(GetDiagnosticLicenceEntry(Licences));
                // All four conditions must hold before the hub-site request is made; if any one
                // fails, SpHubSites keeps its empty list.
                if (SharePointHelper.IsOffice365SharePoint(SpItem.WebApplicationUrl) && MenuItem.SpScope == SpScope.WebApplication && MenuItem.OptionType == UIOptionType.Create && IsTenantAdministrator)
                {
                    SpHubSites = SharePointHelper.GetHubSites(HttpClientHelper, SpItem.WebApplicationUrl);
                }

                var configurationCheckResult = ConfigurationHelper.CheckConfiguration(CustomFilePathData, this);
                // Any status other than Custom leaves CustomSolutionDetails unset.
                if (configurationCheckResult.Status == ConfigurationStatus.Custom)
                {
                    CustomSolutionDetails = configurationCheckResult.SolutionDetails;
                }
            }
            catch (Exception ex)
            {
                // The current method's name is Load, so the message reads "UIContext.Load failed.
                // " followed by the inner message.
                throw new ProvisioningException("UIContext." + MethodBase.GetCurrentMethod().Name + " failed. " + ex.Message, ex);
            }
        }

        /// <summary>
        /// Logs the count and each remaining option. Calling it between filters shows what each
        /// step left behind.
        /// </summary>
        public void DiagnosticsOutputMenuItemOptions()
        {
            DiagnosticsAppendLine(string.Format("Menu Options: {0}", MenuItem.Options.Count));
            foreach (var option in MenuItem.Options)
            {
                DiagnosticsAppendLineIndented(option.UIOptionToString());
            }
        }

        #endregion

        #region Filtering

        /// <summary>
        /// Keeps options whose Enabled flag is true and logs the rest. Unlike the other filters, it
        /// does not return early for web-application scope.
        /// </summary>
        public void FilterOptionsBasedOnDisabled()
        {
            DiagnosticsAddMinorDivider();
            DiagnosticsAppendLine("FilterOptionsBasedOnDisabled");
            DiagnosticsAppendLineIndented("Does IsFiltered Apply? No");
            List<UIOption> includedUIOptions = new List<UIOption>();
            foreach (var option in MenuItem.Options)
            {
                if (option.Enabled)
                {
                    includedUIOptions.Add(option);
                }
                else
                {
                    DiagnosticsAppendLineIndented(option.UIOptionToString());
                }
            }

            // A fresh list is assigned rather than removing items inside the foreach, which would
            // change the collection while it is being enumerated.
            MenuItem.Options = includedUIOptions;
        }

        /// <summary>
        /// At web-application scope it returns with Options untouched. Otherwise it keeps each
        /// option that has no site template, an asterisk template, or a template equal to the
        /// current web's WebTemplateNameAndConfigurationId. For example, if the web's identifier is
        /// T, an option for T or "*" stays, and an option for U is logged and dropped.
        /// </summary>
        public void FilterOptionsBasedOnSiteTemplate()
        {
            DiagnosticsAddMinorDivider();
            DiagnosticsAppendLine("FilterOptionsBasedOnSiteTemplate");
            DiagnosticsAppendLineIndented("Does IsFiltered Apply? No");
            if (MenuItem.SpScope == SpScope.WebApplication)
            {
                return;
            }

            //CONTEXT SPECIFIC - GET HERE TO CUSTOMISE FOR HOST AND STAND ALONE TOOLS
            if (_currentSite == null)
            {
                // This fetch is shared with FilterOptionsBasedOnExcludeSiteTemplate; whichever
                // filter runs first makes the call.
                _currentSite = CsomHelper.GetWeb(SpItem.GetSiteUrl());
            }

            DiagnosticsAppendLineIndented("Site Url: " + _currentSite.Url);
            DiagnosticsAppendLineIndented("Site Template: " + _currentSite.WebTemplateNameAndConfigurationId);

            List<UIOption> includedUIOptions = new List<UIOption>();
            foreach (var option in MenuItem.Options)
            {
                // A blank or asterisk SiteTemplate means the option applies to any template and
                // needs no comparison.
                if (string.IsNullOrWhiteSpace(option.SiteTemplate) || option.SiteTemplateIsAsterisk())
                {
                    includedUIOptions.Add(option);
                }
                else if (option.EqualsSiteTemplate(_currentSite.WebTemplateNameAndConfigurationId))
                {
                    includedUIOptions.Add(option);
                }
                else
                {
                    DiagnosticsAppendLineIndented(option.UIOptionToString());
                }
            }

            MenuItem.Options = includedUIOptions;
        }

        /// <summary>
        /// Works the inverse way to the site-template filter: an option is dropped only when its
        /// ExcludeSiteTemplate matches the current web's template identifier. Web-application scope
        /// returns unchanged.
        /// </summary>
        public void FilterOptionsBasedOnExcludeSiteTemplate()
        {
            DiagnosticsAddMinorDivider();
            DiagnosticsAppendLine("FilterOptionsBasedOnExcludeSiteTemplate");
            DiagnosticsAppendLineIndented("Does IsFiltered Apply? No");
            if (MenuItem.SpScope == SpScope.WebApplication)
            {
                return;
            }

            //CONTEXT SPECIFIC - GET HERE TO CUSTOMISE FOR HOST AND STAND ALONE TOOLS
            if (_currentSite == null)
            {
                // Reuses _currentSite if the site-template filter already loaded it.
                _currentSite = CsomHelper.GetWeb(SpItem.GetSiteUrl());
            }

            DiagnosticsAppendLineIndented("Site Url: " + _currentSite.Url);
            DiagnosticsAppendLineIndented("Site Template: " + _currentSite.WebTemplateNameAndConfigurationId);

            List<UIOption> includedUIOptions = new List<UIOption>();
            foreach (var option in MenuItem.Options)
            {
                // An option with no exclusion set is always kept.
                if (string.IsNullOrWhiteSpace(option.ExcludeSiteTemplate))
                {
                    includedUIOptions.Add(option);
                }
                else if (!option.EqualsExcludeSiteTemplate(_currentSite.WebTemplateNameAndConfigurationId))
                {
                    includedUIOptions.Add(option);
                }
                else
                {
                    DiagnosticsAppendLineIndented(option.UIOptionToString());
                }
            }

            MenuItem.Options = includedUIOptions;
        }

        /// <summary>
        /// At web-application scope it returns unchanged. Otherwise it finds the first filter rule
        /// matching the root web's columns, and if none matches it keeps every option. Options not
        /// marked IsFiltered always pass. A filtered option must match the rule's SubFilterValue
        /// against its SubPackageKey, unless that key is an asterisk or the rule has no sub-filter;
        /// in that case it must match FilterValue against its PackageKey.
        /// </summary>
        public void FilterOptionsBasedOnRules()
        {
            DiagnosticsAddMinorDivider();
            DiagnosticsAppendLine("FilterOptionsBasedOnRules");
            DiagnosticsAppendLineIndented("Does IsFiltered Apply? Yes");
            if (MenuItem.SpScope == SpScope.WebApplication)
            {
                return;
            }

            List<UIOption> includedUIOptions = new List<UIOption>();

            // Need to get OOTB fields AND CALCULATED fields from root web
            string rootWebUrl = SharePointHelper.GetRootWebUrl(HttpClientHelper, SpItem.GetSiteUrl());
            // Both ordinary and calculated fields come from the root web, so rule matching is done
            // against site-collection-level columns, not the current subweb.
            List<CsomField> existingSiteColumns = CsomHelper.GetFields(rootWebUrl, this);
            List<CsomCalculatedField> existingCalculatedSiteColumns = CsomHelper.GetCalculatedFields(rootWebUrl, this);

            FilterRule filterRule = FindFilterRule(existingSiteColumns, existingCalculatedSiteColumns);
            // With no matching rule, the method returns before any option is removed, including
            // filtered ones.
            if (filterRule == null)
            {
                return;
            }
            DiagnosticsAppendLineIndented("Found: " + filterRule.FilterConditions_ToString() + " FilterRule" + filterRule.FilterRule_ToString());

            List<UIOption> incompatibleUIOptions = new List<UIOption>();
            foreach (var option in MenuItem.Options)
            {
                if (!option.IsFiltered)
                {
                    includedUIOptions.Add(option);
                }
                else if (!string.IsNullOrWhiteSpace(filterRule.SubFilterValue) && !option.SubPackageKeyIsAsterisk())
                {
                    // This uses string.Equals, which is case-sensitive, unlike the package-key
                    // checks in the licence filter.
                    if (filterRule.SubFilterValue.Equals(option.SubPackageKey))
                    {
                        includedUIOptions.Add(option);
                    }
                    else
                    {
                        incompatibleUIOptions.Add(option);
                    }
                }
                else if (!string.IsNullOrWhiteSpace(filterRule.FilterValue))
                {
                    if (filterRule.FilterValue.Equals(option.PackageKey))
                    {
                        includedUIOptions.Add(option);
                    }
                    else
                    {
                        incompatibleUIOptions.Add(option);
                    }
                }
                else
                {
                    // When the matched rule has neither a sub-filter value nor a filter value,
                    // every filtered option is dropped.
                    incompatibleUIOptions.Add(option);
                }
            }

            // This block only logs; the incompatible options are already excluded because only
            // includedUIOptions is assigned back.
            if (incompatibleUIOptions.Count > 0)
            {
                foreach (var option in incompatibleUIOptions)
                {
                    DiagnosticsAppendLineIndented("Incompatible:" + option.UIOptionToString());
                }
                DiagnosticsAppendLineIndented(String.Format("Total: {0}", incompatibleUIOptions.Count));
            }

            MenuItem.Options = includedUIOptions;
        }

        /// <summary>
        /// Non-filtered options pass. A filtered option's package must exist in master data, or a
        /// ProvisioningException stops the whole method. Packages that carry no licences pass.
        /// Packages that do carry licences pass when ContainsLicence accepts the set of held codes.
        /// Otherwise the outcome depends on whether any licence is held at all.
        /// </summary>
        public void FilterOptionsBasedOnLicences()
        {
            try
            {
                DiagnosticsAddMinorDivider();
                DiagnosticsAppendLine(MethodBase.GetCurrentMethod().Name);
                DiagnosticsAppendLineIndented("Does IsFiltered Apply? Yes");
                DiagnosticsAppendLineIndented(GetDiagnosticLicenceEntry(Licences));

                // ToDictionary throws on a duplicate package key; the catch below wraps that like
                // any other failure.
                var packagesDictionary = MasterData.GetPackages().ToDictionary(package => package.Key, p => p);

                // A set of codes gives direct lookups and collapses licences that share a code.
                HashSet<string> licenceHashSet = new HashSet<string>();
                foreach (Licence licence in Licences)
                {
                    licenceHashSet.Add(licence.Code);
                }

                List<UIOption> includedUIOptions = new List<UIOption>();
                List<UIOption> licenceUnableToCheckUIOptions = new List<UIOption>();

                foreach (var option in MenuItem.Options)
                {
                    if (!option.IsFiltered)
                    {
                        includedUIOptions.Add(option);
                    }
                    else
                    {
                        if (!packagesDictionary.ContainsKey(option.PackageKey))
                        {
                            throw new ProvisioningException("Unknown package '" + option.PackageKey + "' key for option '" + option.Key + "' key.");
                        }

                        Package package = packagesDictionary[option.PackageKey];
                        if (!package.ContainsLicences())
                        {
                            includedUIOptions.Add(option);
                        }
                        else
                        {
                            if (package.ContainsLicence(licenceHashSet))
                            {
                                includedUIOptions.Add(option);
                            }
                            else
                            {
                                // Without a valid licence you can only check for TEMPLATES or PAGES
                                if (Licences.Count == 0)
                                {
                                    if (option.PackageKey.Equals("MV_CM", StringComparison.OrdinalIgnoreCase) || option.PackageKey.Equals("MV_PR", StringComparison.OrdinalIgnoreCase))
                                    {
                                        licenceUnableToCheckUIOptions.Add(option);
                                    }
                                    else
                                    {
                                        includedUIOptions.Add(option);
                                    }
                                }
                                else
                                {
                                    // Holding some licences but not one this package accepts
                                    // always drops the option.
                                    licenceUnableToCheckUIOptions.Add(option);
                                }
                            }
                        }
                    }
                }

                if (licenceUnableToCheckUIOptions.Any())
                {
                    foreach (var option in licenceUnableToCheckUIOptions)
                    {
                        DiagnosticsAppendLineIndented("Unlicenced:" + option.UIOptionToString());
                    }
                    DiagnosticsAppendLineIndented(String.Format("Total: {0}", licenceUnableToCheckUIOptions.Count));
                }

                MenuItem.Options = includedUIOptions;
            }
            catch (Exception ex)
            {
                // The unknown-package ProvisioningException thrown inside the try is wrapped
                // again, so its message is prefixed with "UIContext.FilterOptionsBasedOnLicences
                // failed. ".
                throw new ProvisioningException("UIContext." + MethodBase.GetCurrentMethod().Name + " failed. " + ex.Message, ex);
            }
        }

        /// <summary>
        /// At web-application scope it returns unchanged. For each option it gathers the package's
        /// components. If site columns are present and no term-set component was collected, it
        /// checks that the taxonomy groups and term sets they use exist. Then, when the option has
        /// list components and no counted component, it checks that the list's content types exist.
        /// The three caches below start null and are shared across options, so each remote lookup
        /// succeeds at most once per call; a lookup that throws leaves its cache null, and the next
        /// option tries again.
        /// </summary>
        public void FilterOptionsBasedOnMissingPrerequisites()
        {
            DiagnosticsAddMinorDivider();
            DiagnosticsAppendLine("FilterOptionsBasedOnMissingPrerequisites");
            if (MenuItem.SpScope == SpScope.WebApplication)
            {
                return;
            }

            Dictionary<string, CsomContentType> existingContentTypesByIdHash = null;
            CsomTermGroup existingRootTermGroup = null;
            Dictionary<string, CsomTermGroup> existingTenantTermGroups = null;
            List<UIOption> includedUIOptions = new List<UIOption>();

            foreach (var option in MenuItem.Options)
            {
                try
                {
                    PackageOption packageOption = MasterData.GetPackageOption(option.PackageKey, option.Key);

                    // Get components
                    List<ComponentSiteColumns> packageSiteColumnsComponents = new List<ComponentSiteColumns>();
                    List<ComponentSiteLists> packageSiteListsComponents = new List<ComponentSiteLists>();
                    List<ComponentTermSets> packageTermSetsComponents = new List<ComponentTermSets>();

                    // Counts site-column, content-type and site-collection-feature components. Any
                    // nonzero count makes the option skip the content-type check at the end. Site
                    // columns are both collected and counted.
                    int totalComponentsIgnored = 0;

                    foreach (PackageComponent component in packageOption.PackageComponents)
                    {
                        // Component types not listed here are ignored and do not affect the
                        // result.
                        switch (component.GetComponentType())
                        {
                            case "SITECOLUMNS":
                                packageSiteColumnsComponents.Add(GetSiteColumnsComponent(component));
                                totalComponentsIgnored++;
                                break;
                            case "CONTENTTYPES":
                                totalComponentsIgnored++;
                                break;
                            case "SITECOLLECTIONFEATURES":
                                totalComponentsIgnored++;
                                break;
                            case "LISTS":
                                packageSiteListsComponents.Add(GetSiteListsComponent(component));
                                break;
                            case "TERMSETS":
                                ComponentTermSets termSetsComponent = GetTermSetsComponent(component);

                                // Only versions other than SPOnline test the term-set component.
                                // If any of its groups is a tenant group, or if the
                                // site-collection term group cannot be reached, the component is
                                // not added. This leaves packageTermSetsComponents empty, which
                                // lets the site-column taxonomy check below run.
                                if (SharePointVersion != SpVersionType.SPOnline)
                                {
                                    if (termSetsComponent.ToObjects().Any(termGroup => termGroup.IsTenantTermGroup))
                                    {
                                        // This break leaves the switch, not the foreach, so the
                                        // component is skipped and the next one is processed.
                                        break;
                                    }

                                    string rootWebUrl = SharePointHelper.GetRootWebUrl(HttpClientHelper, SpItem.GetSiteUrl());
                                    CsomTermGroup siteCollectionTermGroupOrNull = null;
                                    try
                                    {
                                        CsomHelper.GetSiteCollectionTermGroup(rootWebUrl, out siteCollectionTermGroupOrNull);
                                    }
                                    catch (Exception ex)
                                    {
                                        DiagnosticsAppendLineIndented("Collating Components:Unable to communicate with Managed Metadata Service:Component excluded:Component Key='" + component.Key + "'");
                                        DiagnosticsAppendLineIndented("Component Excluded from option:" + option.UIOptionToString());
                                        DiagnosticsAppendLineIndented("Communication Exception: " + ex.Message);
                                        // The failure is logged and the component is skipped; the
                                        // option itself continues to be evaluated.
                                        break;
                                    }
                                }

                                // For SPOnline this is always reached, so any term-set component
                                // there turns off the site-column taxonomy check.
                                packageTermSetsComponents.Add(GetTermSetsComponent(component));
                                break;
                            default:
                                break;

                        }
                    }

                    // Auto select filtering based on prerequisites - Site Columns and Term Sets used in this scenario
                    if (packageSiteColumnsComponents.Count > 0 && packageTermSetsComponents.Count == 0)
                    {
                        // Collate Term Sets from package
                        Dictionary<string, SiteColumnTermSet> packagesTermSetsDictionary = new Dictionary<string, SiteColumnTermSet>();
                        // Site-collection term sets are keyed by name hash, and a repeated name
                        // throws, which is then wrapped with the option's keys below. Tenant term
                        // groups are merged by name hash: term sets from later columns are added
                        // to the first group object seen with that name.
                        Dictionary<string, SiteColumnTermGroup> packageTermGroups = new Dictionary<string, SiteColumnTermGroup>();
                        foreach (var siteColumnComponent in packageSiteColumnsComponents)
                        {
                            foreach (SiteColumn siteColumn in siteColumnComponent.ToObjects())
                            {
                                // Only taxonomy columns bring term-set requirements; other columns
                                // are skipped.
                                if (siteColumn.IsTaxonomy())
                                {
                                    SiteColumnTermGroup siteColumnTermGroup = siteColumn.GetTermGroup();

                                    if (siteColumnTermGroup.IsSiteCollectionTermGroup)
                                    {
                                        foreach (SiteColumnTermSet termSet in siteColumnTermGroup.GetTermSets())
                                        {
                                            if (packagesTermSetsDictionary.ContainsKey(termSet.NameHashCode))
                                            {
                                                throw new ApplicationException("The term set with name '" + termSet.Name + "' has been included more than once.");
                                            }

                                            packagesTermSetsDictionary.Add(termSet.NameHashCode, termSet);
                                        }
                                    }
                                    else
                                    {
                                        if (packageTermGroups.ContainsKey(siteColumnTermGroup.NameHashCode))
                                        {
                                            packageTermGroups[siteColumnTermGroup.NameHashCode].AddTermSets(siteColumnTermGroup.GetTermSets());
                                        }
                                        else
                                        {
                                            packageTermGroups.Add(siteColumnTermGroup.NameHashCode, siteColumnTermGroup);
                                        }
                                    }
                                }
                            }
                        }

                        // The site-collection term group is fetched once and cached. If the call
                        // throws, the option is logged and dropped through continue, and the cache
                        // stays null. If the call returns null, an empty CsomTermGroup is used, so
                        // every required term set counts as missing.
                        if (packagesTermSetsDictionary.Count > 0)
                        {
                            // Get site collection Term Groups ONLY if they don't exist current and and package includes site colmun with TAXID
                            if (existingRootTermGroup == null)
                            {
                                string rootWebUrl = SharePointHelper.GetRootWebUrl(HttpClientHelper, SpItem.GetSiteUrl());
                                CsomTermGroup siteCollectionTermGroupOrNull = null;
                                try
                                {
                                    CsomHelper.GetSiteCollectionTermGroup(rootWebUrl, out siteCollectionTermGroupOrNull);
                                }
                                catch (Exception ex)
                                {
                                    DiagnosticsAppendLineIndented("Filtered Out:Unable to communicate with Managed Metadata Service:" + option.UIOptionToString());
                                    DiagnosticsAppendLineIndented("Communication Exception: " + ex.Message);
                                    continue;
                                }
                                existingRootTermGroup = siteCollectionTermGroupOrNull ?? new CsomTermGroup();
                            }

                            // One required term set missing from the site-collection group is
                            // enough to drop the option.
                            if (existingRootTermGroup.IsMissingAnyTermSet(packagesTermSetsDictionary.Values.ToList()))
                            {
                                DiagnosticsAppendLineIndented("Filtered Out:Missing Prerequisites:" + option.UIOptionToString());
                                continue;
                            }
                        }

                        // Tenant term groups are fetched once by web-application URL and keyed by
                        // name hash. A communication failure drops the current option without
                        // filling the cache.
                        if (packageTermGroups.Count > 0)
                        {
                            // Get current Term Group(s) 
                            if (existingTenantTermGroups == null)
                            {
                                List<CsomTermGroup> tenantTermGroupsOrNull = null;
                                try
                                {
                                    tenantTermGroupsOrNull = CsomHelper.GetTenantTermGroups(SpItem.WebApplicationUrl);
                                }
                                catch (Exception ex)
                                {
                                    DiagnosticsAppendLineIndented("Filtered Out:Unable to communicate with Managed Metadata Service:" + option.UIOptionToString());
                                    DiagnosticsAppendLineIndented("Communication Exception: " + ex.Message);
                                    continue;
                                }
                                // ToDictionary throws if two tenant groups share a name hash; the
                                // per-option catch wraps that failure.
                                existingTenantTermGroups = tenantTermGroupsOrNull.ToDictionary(group => group.NameHashCode, group => group);
                            }

                            // Drops the option when any required group is absent or lacks one of
                            // its term sets.
                            if (MissingTermSetPrerequisite(packageTermGroups.Values.ToList(), existingTenantTermGroups))
                            {
                                DiagnosticsAppendLineIndented("Filtered Out:Missing Prerequisites:" + option.UIOptionToString());
                                continue;
                            }
                        }
                    }

                    // Auto select filtering based on prerequisites - Site Lists
                    if (packageSiteListsComponents.Count == 0 || totalComponentsIgnored > 0)
                    {
                        includedUIOptions.Add(option);
                        continue;
                    }

                    //Test: Site Lists
                    SiteList siteList = GetSiteList(packageSiteListsComponents);
                    // Available content types are read from the root web once per call and keyed
                    // by IdHashCode. MissingContentTypePrerequisite looks them up with the
                    // upper-cased binding ID, so only keys stored in that form can match.
                    if (existingContentTypesByIdHash == null)
                    {
                        string rootWebUrl = SharePointHelper.GetRootWebUrl(HttpClientHelper, SpItem.GetSiteUrl());
                        existingContentTypesByIdHash = CsomHelper.GetAvailableContentTypes(rootWebUrl).ToDictionary(ct => ct.IdHashCode, ct => ct);
                    }
                    if (!MissingContentTypePrerequisite(siteList, existingContentTypesByIdHash))
                    {
                        includedUIOptions.Add(option);
                    }
                    else
                    {
                        DiagnosticsAppendLineIndented("Filtered Out:Missing Prerequisites:" + option.UIOptionToString());
                    }
                }
                catch (Exception ex)
                {
                    // Any failure for one option stops the whole filter, and the message names
                    // that option's package and option keys; Options is then left as it was.
                    throw new ApplicationException("UIContext.FilterOptionsBasedOnMissingPrerequisites failed for '" + option.PackageKey + "' package key and '" + option.Key + "' option key. " + ex.Message, ex);
                }
            }

            MenuItem.Options = includedUIOptions;
        }

        /// <summary>
        /// Returns unchanged for Create menus, for SiteList scope, and for web-application scope
        /// unless the option type is Add. Web scope checks whether a list component's library
        /// already exists. Web-application Add checks whether the package's term group already
        /// exists on the tenant.
        /// </summary>
        public void FilterOptionsBasedOnExistingComponents()
        {
            DiagnosticsAddMinorDivider();
            DiagnosticsAppendLine("FilterOptionsBasedOnExistingComponents");
            // If creating then return
            if (MenuItem.OptionType == UIOptionType.Create)
            {
                return;
            }

            switch (MenuItem.SpScope)
            {
                case SpScope.WebApplication:
                    if (MenuItem.OptionType != UIOptionType.Add)
                    {
                        return;
                    }
                    break;
                case SpScope.SiteList:
                    return;
                default: // SpScope.Web: do nothing allow catch all to flow
                    //filtering can be used
                    break;
            }

            List<UIOption> includedUIOptions = new List<UIOption>();
            foreach (var option in MenuItem.Options)
            {
                try
                {
                    PackageOption packageOption = MasterData.GetPackageOption(option.PackageKey, option.Key);

                    // Get components
                    List<ComponentSiteLists> packageSiteListsComponents = new List<ComponentSiteLists>();
                    List<ComponentTermSets> packageTermSetsComponents = new List<ComponentTermSets>();

                    foreach (PackageComponent component in packageOption.PackageComponents)
                    {
                        switch (component.GetComponentType())
                        {
                            case "LISTS":
                                packageSiteListsComponents.Add(GetSiteListsComponent(component));
                                break;
                            case "TERMSETS":
                                packageTermSetsComponents.Add(GetTermSetsComponent(component));
                                break;
                            default:
                                break;

                        }
                    }

                    // Setup: an option whose term group already exists on the tenant is filtered out
                    if (MenuItem.SpScope == SpScope.WebApplication && MenuItem.OptionType == UIOptionType.Add)
                    {
                        // MANAGED METADATA RUNS ON A SERIALISED ONE AT A TIME 
                        if (packageTermSetsComponents.Count == 1 && packageOption.PackageComponents.Count == 1)
                        {
                            // Only an option whose package consists of exactly one term-sets
                            // component can pass here. The tenant groups are searched by name,
                            // ignoring case, and the option is kept only when no group has that
                            // name.
                            var TEMP_termGroup = GetTermGroup(packageTermSetsComponents);
                            // User permissions are validated before the tenant query; a failure
                            // there is wrapped with the option's keys and ends the method.
                            ValidateEssentialUserPermissions(SpItem.WebApplicationUrl);
                            bool doesTenantTermGroupExist = CsomHelper.GetTenantTermGroups(SpItem.WebApplicationUrl).FirstOrDefault(tg => tg.Name.Equals(TEMP_termGroup.Name, StringComparison.OrdinalIgnoreCase)) != null;
                            if (!doesTenantTermGroupExist)
                            {
                                includedUIOptions.Add(option);
                            }
                        }
                        // Every web-application Add option ends here, whether kept or not. Options
                        // with any other component layout are dropped without a log entry.
                        continue;
                    }

                    // Lists
                    if (packageSiteListsComponents.Count == 0)
                    {
                        includedUIOptions.Add(option);
                        continue;
                    }

                    //Site URL: We can ignore for the base Site Collections.
                    SiteList siteList = GetSiteList(packageSiteListsComponents);
                    // Only lists whose TemplateType is the string "100" are probed for existence;
                    // any other template type is kept without a check.
                    if (!siteList.TemplateType.Equals("100"))
                    {
                        includedUIOptions.Add(option);
                        continue;
                    }

                    // Joins the site URL and list URL with exactly one slash: "sites/a/" and
                    // "/Lists/B" become "sites/a/Lists/B". An existing library drops the option,
                    // and the option is logged as already existing.
                    if (!SharePointHelper.DoesLibraryExist(HttpClientHelper, siteList.Title, SpItem.GetSiteUrl().TrimEnd('/') + "/" + siteList.Url.TrimStart('/'), SpItem.GetSiteUrl()))
                    {
                        includedUIOptions.Add(option);
                    }
                    else
                    {
                        DiagnosticsAppendLineIndented("Already Exists:" + option.UIOptionToString());
                    }
                }
                catch (Exception ex)
                {
                    throw new ApplicationException("FilterOptionsBasedOnExistingComponents failed for '" + option.PackageKey + "' package key and '" + option.Key + "' option key. " + ex.Message, ex);
                }
            }

            MenuItem.Options = includedUIOptions;
        }

        /// <summary>
        /// Returns an entry for each file in the top level of the configuration folder whose
        /// extension is .zip, ignoring case. Subfolders are not searched. A missing folder throws;
        /// an empty folder gives an empty list.
        /// </summary>
        public List<ConfigurationZipFile> GetConfigurationZipFiles()
        {
            DirectoryInfo directoryInfo = new DirectoryInfo(_configurationSourceDirectory);
            if (!Directory.Exists(directoryInfo.FullName))
            {
                throw new ApplicationException("The configuration folder '" + directoryInfo.FullName + "' does not exist.");
            }

            IEnumerable<FileInfo> fileInfoList = directoryInfo.GetFiles()
                .Where(cf => cf.Extension.Equals(".zip", StringComparison.OrdinalIgnoreCase));


            List<ConfigurationZipFile> configurationZipFiles = new List<ConfigurationZipFile>();
            foreach (FileInfo configurationFile in fileInfoList)
            {
                configurationZipFiles.Add(new ConfigurationZipFile() { FileNameAndExtension = configurationFile.Name, FilePath = configurationFile.FullName, ConfigurationDirectory = true });
            }

            return configurationZipFiles;
        }

        /// <summary>
        /// A single ExistingData instance is passed to the check for every option. An option is
        /// kept when the check's IncludeUIOption returns true. There is no scope-based early return
        /// and no wrapping of exceptions here.
        /// </summary>
        public void FilterOptionsBasedOnDiscrepancies()
        {
            DiagnosticsAddMinorDivider();
            DiagnosticsAppendLine("FilterOptionsBasedOnDiscrepancies");
            List<UIOption> includedUIOptions = new List<UIOption>();

            ExistingData existingData = new ExistingData(CsomHelper, HttpClientHelper);

            foreach (var option in MenuItem.Options)
            {
                DiscrepancyResult discrepancyCheck = CheckUIOptionForDiscrepancies(MenuItem, option.PackageKey, option.Key, existingData);

                if (discrepancyCheck.IncludeUIOption())
                {
                    includedUIOptions.Add(option);
                }
                else
                {
                    DiagnosticsAppendLineIndented(option.UIOptionToString());
                }
            }

            MenuItem.Options = includedUIOptions;
        }

        public void SortOptions()
        {
            // Configuration options get key 1 and all others key 2, so configuration comes first,
            // then ascending SortOrder. OrderBy is stable, so options with equal SortOrder keep
            // their filtered order. Example: a configuration option with SortOrder 5 comes before
            // any other option with SortOrder 1.
            MenuItem.Options = MenuItem.Options.OrderBy(option => option.DataType == RallaVik.Solutions.Provisioning.Shared.Domain.Data.DataType.Configuration ? 1 : 2).ThenBy(option => option.SortOrder).ToList();
        }

        /// <summary>
        /// Upper-cases the internal names of the existing columns before handing them to each rule.
        /// The first rule to match wins, scanning filters in order and then each filter's rules in
        /// order. It returns null when nothing matches or when Filters is empty.
        /// </summary>
        private FilterRule FindFilterRule(List<CsomField> existingSiteColumns, List<CsomCalculatedField> existingCalculatedSiteColumns)
        {
            HashSet<string> existingFields = new HashSet<string>();
            foreach (var existingField in existingSiteColumns)
            {
                existingFields.Add(existingField.InternalName.ToUpper());
            }

            foreach (var filter in Filters)
            {
                foreach (var FilterRule in filter.FilterRules)
                {
                    if (FilterRule.MatchesSiteColumnFilteringRules(existingFields, existingCalculatedSiteColumns))
                    {
                        return FilterRule;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Returns true at the first content-type binding whose upper-cased ID is not among the
        /// existing keys. A list with no bindings returns false, so it passes.
        /// </summary>
        private bool MissingContentTypePrerequisite(RallaVik.DMF.PnpCore.Domain.PnP.SiteList siteList, Dictionary<string, CsomContentType> existingContentTypesByIdHash)
        {
            foreach (ContentTypeBinding contentTypeBinding in siteList.ContentTypeBindings)
            {
                string ctIdHash = contentTypeBinding.ContentTypeID.ToUpper();
                if (!existingContentTypesByIdHash.ContainsKey(ctIdHash))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// A null or empty list gives fixed text. Otherwise the count comes from the argument and
        /// the codes are comma-joined: two licences coded A and B give "Licences: 2 (A,B)".
        /// </summary>
        private string GetDiagnosticLicenceEntry(List<Licence> licences)
        {
            if (licences == null || !licences.Any())
            {
                return "No licences therefore DMS evaluator";
            }
            return string.Format("Licences: {0} ({1})", licences.Count, string.Join(",",Licences.Select(l=> l.Code)));
        }

        /// <summary>
        /// Returns true as soon as one required group is absent by name hash, or is present but
        /// missing any of its term sets. An empty list of required groups returns false.
        /// </summary>
        private bool MissingTermSetPrerequisite(List<SiteColumnTermGroup> pnpTermGroups, Dictionary<string, CsomTermGroup> existingTermGroupsHashByName)
        {
            foreach (var pnpTermGroup in pnpTermGroups)
            {
                if (!existingTermGroupsHashByName.ContainsKey(pnpTermGroup.NameHashCode))
                {
                    return true;
                }
                if (existingTermGroupsHashByName[pnpTermGroup.NameHashCode].IsMissingAnyTermSet(pnpTermGroup.GetTermSets()))
                {
                    return true;
                }
            }

            return false;
        }

        #endregion
    }
}
