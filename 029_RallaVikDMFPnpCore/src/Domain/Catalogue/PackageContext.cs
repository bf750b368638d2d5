using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Components;
using RallaVik.DMF.PnpCore.Domain.Csom;
using RallaVik.DMF.PnpCore.Domain.Data;
using RallaVik.DMF.PnpCore.Domain.MV;
using RallaVik.DMF.PnpCore.Domain.PnP;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.Shared.Domain.SP;
using RallaVik.Solutions.Provisioning.Shared.Domain.TM;
using SiteList = RallaVik.DMF.PnpCore.Domain.PnP.SiteList;

namespace RallaVik.DMF.PnpCore.Domain.Catalogue
{
    /// <summary>
    /// One run of a package option: the option's components sorted by type, the caller's
    /// parameters, and what this run has created so far. Call Load before anything else.
    /// </summary>
    public class PackageContext : BaseContext
    {
        /// <summary>
        /// The component types that act on the option's list; they are left out when the caller
        /// chose not to include the list.
        /// </summary>
        private static readonly string[] s_listComponentTypes =
        {
            ComponentTypes.SiteLists, ComponentTypes.AddColumns, ComponentTypes.CalculatedColumns, ComponentTypes.ColumnDefaultValues,
            ComponentTypes.DeleteContentTypes, ComponentTypes.DeleteViews, ComponentTypes.FindSiteLists, ComponentTypes.HideColumns,
            ComponentTypes.RequiredColumns, ComponentTypes.SiteListAdditionalSettings, ComponentTypes.SiteListContents, ComponentTypes.SiteListItems
        };

        public PackageContext(bool standalone, string standaloneLicenceDirectory, string hostApplicationName, string hostApplicationVersion, string pnpVersion,
            string packageKey, string optionKey, SpItem spItem, PackageParameters parameters,
            FilePathData builtInFilePathData, FilePathData customFilePathData, string diagnosticsDirectory,
            IClientContextFactory clientContextFactory, IHttpClientFactory httpClientFactory)
            : base(standalone, standaloneLicenceDirectory, hostApplicationName, hostApplicationVersion, pnpVersion, spItem, builtInFilePathData, customFilePathData, diagnosticsDirectory, clientContextFactory, httpClientFactory)
        {
            PackageKey = packageKey;
            OptionKey = optionKey;
            Parameters = parameters;
        }

        public string PackageKey { get; }

        public string OptionKey { get; }

        public PackageParameters Parameters { get; }

        public bool IsRepair => Parameters.IsRepair;

        public string WebApplicationUrl => SpItem.WebApplicationUrl;

        public List<PackageComponent> ComponentsIncluded { get; } = new List<PackageComponent>();

        public List<PackageComponent> ComponentsExcluded { get; } = new List<PackageComponent>();

        #region Component lists

        public List<ComponentSiteListsContentTypesAddColumns> AddColumnsComponentList { get; } = new List<ComponentSiteListsContentTypesAddColumns>();
        public List<ComponentSiteListsCalculatedColumns> CalculatedColumnsComponentList { get; } = new List<ComponentSiteListsCalculatedColumns>();
        public List<ComponentChannels> ChannelsComponentList { get; } = new List<ComponentChannels>();
        public List<ComponentSiteListsColumnDefaultValues> ColumnDefaultValuesComponentList { get; } = new List<ComponentSiteListsColumnDefaultValues>();
        public List<ComponentSiteListsDeleteContentTypes> DeleteContentTypesComponentList { get; } = new List<ComponentSiteListsDeleteContentTypes>();
        public List<ComponentDeleteSiteLists> DeleteSiteListsComponentList { get; } = new List<ComponentDeleteSiteLists>();
        public List<ComponentSiteListsDeleteViews> DeleteViewsComponentList { get; } = new List<ComponentSiteListsDeleteViews>();
        public List<ComponentFindSiteList> FindSiteListComponentList { get; } = new List<ComponentFindSiteList>();
        public List<ComponentSiteListsContentTypesHideColumns> HideColumnsComponentList { get; } = new List<ComponentSiteListsContentTypesHideColumns>();
        public List<ComponentSiteListsContentTypesRequiredColumns> RequiredColumnsComponentList { get; } = new List<ComponentSiteListsContentTypesRequiredColumns>();
        public List<ComponentSearchConfigurations> SearchConfigurations_ComponentList { get; } = new List<ComponentSearchConfigurations>();
        public List<ComponentSites> Sites_ComponentList { get; } = new List<ComponentSites>();
        public List<ComponentSiteCollections> SiteCollectionsComponentList { get; } = new List<ComponentSiteCollections>();
        public List<ComponentSiteColumns> SiteColumnsComponentList { get; } = new List<ComponentSiteColumns>();
        public List<ComponentSiteContentTypesAdditionalSettings> SiteContentTypesAdditionalSettingsComponentList { get; } = new List<ComponentSiteContentTypesAdditionalSettings>();
        public List<ComponentSiteContentTypes> SiteContentTypesComponentList { get; } = new List<ComponentSiteContentTypes>();
        public List<ComponentSiteCollectionFeatures> SiteCollectionFeaturesComponentList { get; } = new List<ComponentSiteCollectionFeatures>();
        public List<ComponentSiteListsAdditionalSettings> SiteListsAdditionalSettingsComponentList { get; } = new List<ComponentSiteListsAdditionalSettings>();
        public List<ComponentSiteListContents> SiteListContentsComponentList { get; } = new List<ComponentSiteListContents>();
        public List<ComponentSiteListItems> SiteListItemsComponentList { get; } = new List<ComponentSiteListItems>();
        public List<ComponentSiteLists> SiteListsComponentList { get; } = new List<ComponentSiteLists>();
        public List<ComponentTeams> TeamsComponentList { get; } = new List<ComponentTeams>();
        public List<ComponentTermSets> TermSetsComponentList { get; } = new List<ComponentTermSets>();

        #endregion

        #region Load

        /// <summary>
        /// Loads the master data and sorts the option's components into the lists above; list
        /// components are excluded when the caller chose not to include the list.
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
                MasterData = XmlDataHelper.LoadMasterData(MasterDataType.PackageProcessing, BuiltIn_FilePathData, CustomFilePathData, this);

                Parameters.GetSite()?.Set_Url(SpItem);
                Parameters.GetSiteCollection()?.SetUrl(SpItem);

                PackageOption packageOption = MasterData.GetPackageOption(PackageKey, OptionKey);
                foreach (PackageComponent component in packageOption.PackageComponents)
                {
                    string componentType = component.GetComponentType();
                    if (Parameters.ExcludeList && s_listComponentTypes.Contains(componentType))
                    {
                        ComponentsExcluded.Add(component);
                        continue;
                    }

                    ComponentsIncluded.Add(component);
                    AddComponent(componentType, component);
                }
            }
            catch (Exception ex)
            {
                throw new ProvisioningException("PackageContext." + MethodBase.GetCurrentMethod().Name + " failed. " + ex.Message, ex);
            }
        }

        private void AddComponent(string componentType, PackageComponent component)
        {
            switch (componentType)
            {
                case ComponentTypes.AddColumns: AddColumnsComponentList.Add(Get_AddColumns_Component(component)); break;
                case ComponentTypes.CalculatedColumns: CalculatedColumnsComponentList.Add(Get_CalculatedColumns_Component(component)); break;
                case ComponentTypes.Channels: ChannelsComponentList.Add(Get_Channels_Component(component)); break;
                case ComponentTypes.ColumnDefaultValues: ColumnDefaultValuesComponentList.Add(Get_ColumnDefaultValues_Component(component)); break;
                case ComponentTypes.DeleteContentTypes: DeleteContentTypesComponentList.Add(Get_DeleteContentTypes_Component(component)); break;
                case ComponentTypes.DeleteSiteLists: DeleteSiteListsComponentList.Add(Get_DeleteSiteList_Component(component)); break;
                case ComponentTypes.DeleteViews: DeleteViewsComponentList.Add(Get_DeleteViews_Component(component)); break;
                case ComponentTypes.FindSiteLists: FindSiteListComponentList.Add(Get_FindSiteList_Component(component)); break;
                case ComponentTypes.HideColumns: HideColumnsComponentList.Add(Get_HideColumns_Component(component)); break;
                case ComponentTypes.RequiredColumns: RequiredColumnsComponentList.Add(Get_RequiredColumns_Component(component)); break;
                case ComponentTypes.SearchConfigurations: SearchConfigurations_ComponentList.Add(Get_SearchConfigurations_Component(component)); break;
                case ComponentTypes.Sites: Sites_ComponentList.Add(Get_Sites_Component(component)); break;
                case ComponentTypes.SiteCollections: SiteCollectionsComponentList.Add(Get_SiteCollections_Component(component)); break;
                case ComponentTypes.SiteColumns: SiteColumnsComponentList.Add(GetSiteColumnsComponent(component)); break;
                case ComponentTypes.SiteContentTypeAdditionalSettings: SiteContentTypesAdditionalSettingsComponentList.Add(Get_SiteContentTypes_AdditionalSettings_Component(component)); break;
                case ComponentTypes.SiteContentTypes: SiteContentTypesComponentList.Add(Get_SiteContentTypes_Component(component)); break;
                case ComponentTypes.SiteCollectionFeatures: SiteCollectionFeaturesComponentList.Add(Get_SiteCollectionFeatures_Component(component)); break;
                case ComponentTypes.SiteListAdditionalSettings: SiteListsAdditionalSettingsComponentList.Add(Get_SiteLists_AdditionalSettings_Component(component)); break;
                case ComponentTypes.SiteListContents: SiteListContentsComponentList.Add(Get_SiteListContents_Component(component)); break;
                case ComponentTypes.SiteListItems: SiteListItemsComponentList.Add(Get_SiteListItems_Component(component)); break;
                case ComponentTypes.SiteLists: SiteListsComponentList.Add(GetSiteListsComponent(component)); break;
                case ComponentTypes.Teams: TeamsComponentList.Add(Get_Teams_Component(component)); break;
                case ComponentTypes.TermSets: TermSetsComponentList.Add(GetTermSetsComponent(component)); break;
            }
        }

        /// <summary>
        /// Checks that the caller supplied what the containers need, and skips site column and
        /// content type components whose definitions all exist already (unless repairing).
        /// </summary>
        public void ValidateAndSkipComponents(Progress.Progress progress)
        {
            if (ContainsSiteCollectionComponent() && !Parameters.ContainsSiteCollection())
            {
                throw new ResponseWarningException("The option creates a site collection, yet no site collection details have been provided.");
            }
            if (ContainsTeamsComponent() && !Parameters.ContainsTeam())
            {
                throw new ResponseWarningException("The option creates a team, yet no team details have been provided.");
            }
            if (ContainsChannelsComponent() && !Parameters.ContainsChannel())
            {
                throw new ResponseWarningException("The option creates a channel, yet no channel details have been provided.");
            }
            if (IsRepair || CreatesSiteCollection() || (!ContainsSiteColumnsComponents() && !ContainsContentTypesComponent()))
            {
                return;
            }

            string rootWebUrl = SharePointHelper.GetRootWebUrl(HttpClientHelper, SpItem.GetSiteUrl());
            if (ContainsSiteColumnsComponents())
            {
                HashSet<string> existingFieldIds = new HashSet<string>(CsomHelper.GetFields(rootWebUrl, this).Select(f => f.IdStringValueHashCode));
                Skip(SiteColumnsComponentList, c => c.ToObjects().All(sc => existingFieldIds.Contains(sc.IdMinusBracesHashCode())), progress);
            }
            if (ContainsContentTypesComponent())
            {
                HashSet<string> existingContentTypeIds = new HashSet<string>(CsomHelper.GetAvailableContentTypes(rootWebUrl).Select(ct => ct.IdHashCode));
                Skip(SiteContentTypesComponentList, c => c.ToObjects().All(ct => existingContentTypeIds.Contains(ct.ID_HashCode)), progress);
            }
        }

        private void Skip<T>(List<T> components, Func<T, bool> alreadyPresent, Progress.Progress progress) where T : CommonBase
        {
            foreach (T component in components.Where(alreadyPresent).ToList())
            {
                DiagnosticsAppendLineIndented("Skipped, already present: " + component.Key);
                components.Remove(component);
                progress.AddSkippedComponent(component.Key);
            }
        }

        /// <summary>
        /// Throws while a site collection feature of the option is not yet active on the site
        /// collection.
        /// </summary>
        public void ValidateSiteCollectionFeatureActivation(string siteCollectionUrl)
        {
            HashSet<Guid> activeFeatures = new HashSet<Guid>(CsomHelper.GetSiteCollectionFeatures(siteCollectionUrl).Select(f => f.DefinitionId));
            foreach (SiteCollectionFeature feature in SiteCollectionFeaturesComponentList.SelectMany(c => c.ToObjects()))
            {
                if (!activeFeatures.Contains(feature.DefinitionId))
                {
                    throw new ProvisioningException("The site collection feature '" + feature.ID + "' is not active on '" + siteCollectionUrl + "'.");
                }
            }
        }

        #endregion

        #region Contains

        public bool ContainsAddColumnsComponent() => AddColumnsComponentList.Any();
        public bool ContainsCalculatedColumnsComponent() => CalculatedColumnsComponentList.Any();
        public bool ContainsChannelsComponent() => ChannelsComponentList.Any();
        public bool ContainsColumnDefaultValuesComponent() => ColumnDefaultValuesComponentList.Any();
        public bool ContainsConfigurationFileZip() => Parameters.ContainsConfigurationZipFile();
        public bool ContainsContentTypesAdditionalSettingsComponent() => SiteContentTypesAdditionalSettingsComponentList.Any();
        public bool ContainsContentTypesComponent() => SiteContentTypesComponentList.Any();
        public bool ContainsCsomSiteList() => Parameters.ContainsCsomSiteList();
        public bool ContainsDeleteContentTypesComponent() => DeleteContentTypesComponentList.Any();
        public bool ContainsDeleteSiteListsComponent() => DeleteSiteListsComponentList.Any();
        public bool ContainsDeleteViewsComponent() => DeleteViewsComponentList.Any();
        public bool ContainsFindSiteListsComponent() => FindSiteListComponentList.Any();
        public bool ContainsHideColumnsComponents() => HideColumnsComponentList.Any();
        public bool ContainsRequiredColumnsComponents() => RequiredColumnsComponentList.Any();
        public bool ContainsSearchConfigurationsComponent() => SearchConfigurations_ComponentList.Any();
        public bool ContainsSiteCollectionComponent() => SiteCollectionsComponentList.Any();
        public bool ContainsSiteCollectionFeaturesComponents() => SiteCollectionFeaturesComponentList.Any();
        public bool ContainsSiteColumnsComponents() => SiteColumnsComponentList.Any();
        public bool ContainsSiteComponent() => Sites_ComponentList.Any();
        public bool ContainsSiteListAdditionalSettingsComponent() => SiteListsAdditionalSettingsComponentList.Any();
        public bool ContainsSiteListComponent() => SiteListsComponentList.Any();
        public bool ContainsSiteListContentsComponents() => SiteListContentsComponentList.Any();
        public bool ContainsSiteListItemsComponent() => SiteListItemsComponentList.Any();
        public bool ContainsTeamsComponent() => TeamsComponentList.Any();
        public bool ContainsTermSetsComponent() => TermSetsComponentList.Any();

        public bool ContainsTaxonomySiteColumns() => SiteColumnsComponentList.SelectMany(c => c.ToObjects()).Any(sc => sc.IsTaxonomy());

        private bool CreatesSiteCollection() => ContainsSiteCollectionComponent() || ContainsTeamsComponent();

        #endregion

        #region Get components

        public ComponentSiteListsContentTypesAddColumns GetAddColumnsComponent() => Single(AddColumnsComponentList);
        public ComponentSiteListsCalculatedColumns GetCalculatedColumnsComponent() => Single(CalculatedColumnsComponentList);
        public ComponentSiteListsColumnDefaultValues GetColumnDefaultValuesComponent() => Single(ColumnDefaultValuesComponentList);
        public ComponentSiteListsDeleteContentTypes Get_DeleteContentTypesComponent() => Single(DeleteContentTypesComponentList);
        public ComponentDeleteSiteLists GetDeleteSiteListsComponent() => Single(DeleteSiteListsComponentList);
        public ComponentSiteListsDeleteViews GetDeleteViewsComponent() => Single(DeleteViewsComponentList);
        public ComponentFindSiteList GetFindSiteListComponent() => Single(FindSiteListComponentList);
        public ComponentSearchConfigurations Get_SearchConfigurations_Component() => Single(SearchConfigurations_ComponentList);
        public ComponentSites GetSitesComponent() => Single(Sites_ComponentList);
        public ComponentSiteListItems Get_SiteListItems_Component() => Single(SiteListItemsComponentList);
        public ComponentSiteLists GetSiteListsComponent() => Single(SiteListsComponentList);
        public List<ComponentSiteListsContentTypesHideColumns> GetHideColumnsComponents() => HideColumnsComponentList;
        public List<ComponentSiteListsContentTypesRequiredColumns> GetRequiredColumnsComponents() => RequiredColumnsComponentList;
        public List<ComponentSiteListsAdditionalSettings> GetSiteListsAdditionalSettingsComponents() => SiteListsAdditionalSettingsComponentList;
        public List<ComponentSiteContentTypesAdditionalSettings> GetContentTypesAdditionalSettingsComponents() => SiteContentTypesAdditionalSettingsComponentList;
        public List<ComponentSiteListContents> GetSiteListContentsComponents() => SiteListContentsComponentList;

        /// <summary>
        /// A child component of a document set is named by the caller and need not be part of the
        /// option.
        /// </summary>
        public ComponentSiteListContents GetDocumentSetChildComponent(string componentKey)
        {
            return Get_SiteListContents_Component(new PackageComponent { Key = componentKey });
        }

        private static T Single<T>(List<T> components) where T : CommonBase
        {
            if (components.Count > 1)
            {
                throw new ApplicationException("We do not support multiple components of type '" + typeof(T).Name + "' (" + string.Join(", ", components.Select(c => c.Key)) + ").");
            }
            return components.FirstOrDefault();
        }

        #endregion

        #region Template XML

        public string GetRootSiteBaseSiteTemplate() => Parameters.GetRootSiteBaseSiteTemplate();

        public string GetSiteCollectionFeaturesXml() => PnpTemplateHelper.AddSiteCollectionFeaturesWrapperXml(string.Concat(SiteCollectionFeaturesComponentList.Select(c => c.ToXml())));

        public string Get_SiteCollection_ContentTypes_Xml() => PnpTemplateHelper.AddSiteContentTypesWrapperXml(string.Concat(SiteContentTypesComponentList.Select(c => c.ToXml())));

        public string GetTermSetsXml() => PnpTemplateHelper.AddTermSetsWrapperXml(string.Concat(TermSetsComponentList.Select(c => c.ToXml())));

        /// <summary>
        /// The list XML with the list's LIST_* values (the caller's new list, or the list the item
        /// is) put in place of their tokens.
        /// </summary>
        public string GetSiteListXml()
        {
            string xml = PnpTemplateHelper.AddSiteListsWrapperXml(GetSiteListsComponent().ToXml());
            xml = PnpTemplateHelper.AddParametersToXml(xml, Parameters.ContainsSiteList() ? Parameters.GetSiteListTemplateParameters() : Parameters.ContextTemplateParameters);
            return xml;
        }

        #endregion

        #region Parameters

        public TmTeam GetTeam() => Parameters.GetTeam();

        public TmChannel GetChannel() => Parameters.GetChannel();

        public GenericSiteCollection GetSiteCollection() => Parameters.GetSiteCollection();

        public CsomList GetCsomSiteList() => Parameters.GetCsomSiteList();

        /// <summary>The caller's details of a new list, or null.</summary>
        public GenericSiteList GetGenericSiteList() => Parameters.GetSiteList();

        public ConfigurationZipFile GetConfigurationZipFile() => Parameters.GetConfigurationZipFile();

        public bool TryGetDocumentSet(out SpDocumentSet documentSet)
        {
            documentSet = Parameters.GetDocumentSet();
            return documentSet != null;
        }

        /// <summary>
        /// The list the list-child components act on: the existing list the run works on, the
        /// caller's new list, the list of the item, or else the option's list definition.
        /// </summary>
        public GenericSiteList GetGenericSiteListForChildComponent()
        {
            if (Parameters.ContainsCsomSiteList())
            {
                CsomList csomList = Parameters.GetCsomSiteList();
                return new GenericSiteList(csomList.Description, csomList.BaseTemplate.ToString(), csomList.Title, csomList.UrlSegment);
            }
            if (Parameters.ContainsSiteList())
            {
                return Parameters.GetSiteList();
            }
            if (Parameters.ContextContainsSiteList())
            {
                return Parameters.GetSiteListFromContext();
            }
            if (ContainsSiteListComponent())
            {
                SiteList siteList = GetSiteListsComponent().ToObjects().First();
                return new GenericSiteList(siteList.Description, siteList.TemplateType, siteList.Title, siteList.Url);
            }
            throw new ProvisioningException("The option holds list components, yet there is no list to apply them to.");
        }

        /// <summary>
        /// The package's site for a SITES component: its template and defaults, with the caller's
        /// title, description, URL segment and language where given.
        /// </summary>
        public GenericSite GetSubSite(bool requireCallerDetails)
        {
            Site site = GetSitesComponent().Sites?.FirstOrDefault() ?? throw new ProvisioningException("Site component with '" + GetSitesComponent().Key + "' key contains no site.");
            GenericSite callerSite = Parameters.GetSite();
            if (callerSite == null && requireCallerDetails)
            {
                throw new ResponseWarningException("No site details have been provided.");
            }
            GenericSite subSite = new GenericSite(
                site.BaseSiteTemplate,
                string.IsNullOrWhiteSpace(callerSite?.Description) ? site.Description : callerSite.Description,
                callerSite != null && !callerSite.MissingLanguage() ? callerSite.Language.ToString() : site.HasLanguageId() ? site.LanguageId.ToString() : null,
                string.IsNullOrWhiteSpace(callerSite?.Title) ? site.Title : callerSite.Title,
                string.IsNullOrWhiteSpace(callerSite?.UrlSegment) ? site.UrlSegment : callerSite.UrlSegment);
            subSite.Set_Url(CreatedSiteCollection() || CreatedTeam() ? new SpItem(SpScope.Site, GetParentUrlForSiteComponent(), null, WebApplicationUrl) : SpItem);
            return subSite;
        }

        /// <summary>
        /// The caller's site for a DEFAULT sites component: the caller's details, with the
        /// component's template (else the parent site's) and language where the caller gave none.
        /// </summary>
        public GenericSite GetDefaultSubSite(bool requireLanguage)
        {
            GenericSite subSite = Parameters.GetSite() ?? throw new ResponseWarningException("No site details have been provided.");
            Site site = GetSitesComponent().Sites?.FirstOrDefault();
            if (subSite.MissingBaseSiteTemplate())
            {
                subSite.Set_BaseSiteTemplate(site != null && site.HasBaseSiteTemplate() ? site.BaseSiteTemplate : Parameters.ContextTemplateParameters.Get("SITE_BASESITETEMPLATE"));
            }
            if (subSite.MissingLanguage() && site != null && site.HasLanguageId())
            {
                subSite.Set_Language((uint)site.LanguageId.Value);
            }
            if (requireLanguage && subSite.MissingLanguage())
            {
                throw new ResponseWarningException("No language has been provided for the site.");
            }
            subSite.Set_Url(CreatedSiteCollection() || CreatedTeam() ? new SpItem(SpScope.Site, GetParentUrlForSiteComponent(), null, WebApplicationUrl) : SpItem);
            return subSite;
        }

        #endregion

        #region Created components and URLs

        public string CreatedSiteCollectionUrl { get; private set; }

        public string CreatedSiteUrl { get; private set; }

        public string CreatedTeamUrl { get; private set; }

        public string CreatedChannelUrl { get; private set; }

        public bool CreatedSiteCollection() => !string.IsNullOrWhiteSpace(CreatedSiteCollectionUrl);

        public bool CreatedSite() => !string.IsNullOrWhiteSpace(CreatedSiteUrl);

        public bool CreatedTeam() => !string.IsNullOrWhiteSpace(CreatedTeamUrl);

        public void SetCreatedSiteCollectionUrl(string url) => CreatedSiteCollectionUrl = url;

        public void SetCreatedSiteUrl(string url) => CreatedSiteUrl = url;

        public void SetCreatedTeamUrl(string url) => CreatedTeamUrl = url;

        public void SetCreatedChannelUrl(string url) => CreatedChannelUrl = url;

        /// <summary>The site a SITES component creates its site below.</summary>
        public string GetParentUrlForSiteComponent()
        {
            if (CreatedSiteCollection())
            {
                return CreatedSiteCollectionUrl;
            }
            if (CreatedTeam())
            {
                return CreatedTeamUrl;
            }
            return SpItem.GetSiteUrl();
        }

        /// <summary>The site that holds the option's list: the site created by this run, or the item's site.</summary>
        public string GetSiteListParentUrl()
        {
            return CreatedSite() ? CreatedSiteUrl : GetParentUrlForSiteComponent();
        }

        #endregion
    }
}
