/*
 * Turns one provisioning request object into a package run. ExecuteSpObject checks whether the
 * process has the DMF or migrator assembly loaded, builds a PackageProcessor with file locations
 * picked for that host, and resolves the target context from the request URL. For other hosts it
 * checks the licence, then dispatches on OperationType to one handler per operation. Each handler
 * casts the request to its concrete type, builds a menu description and PackageParameters, adds
 * any object the package needs, and runs the named package option. CheckLicence and
 * CheckConfiguration are separate entry points that reuse the same path and licence-location rules
 * without running a package.
 */
namespace RallaVik.DMF.PnpCore
{
    using RallaVik.Solutions.Provisioning.Interfaces;
    using RallaVik.DMF.PnpCore.Helpers;
    using RallaVik.Solutions.Provisioning.Shared.Domain.Catalogue;
    using RallaVik.Solutions.Provisioning.Shared.Domain.Data;
    using RallaVik.Solutions.Provisioning.Shared.Domain.Paths;
    using RallaVik.Solutions.Provisioning.Shared.Domain.Response;
    using RallaVik.Solutions.Provisioning.Shared.Domain.SP;
    using System;
    using System.Linq;
    using RallaVik.Solutions.Provisioning.Shared.Domain.TM;
    using RallaVik.DMF.PnpCore.Domain.Data;
    using RallaVik.DMF.PnpCore.Domain.SP;
    using RallaVik.DMF.PnpCore.Domain.UI;
    using RallaVik.DMF.PnpCore.Domain.Catalogue;
    using RallaVik.DMF.PnpCore.Domain.Common;
    using System.IO;
    using System.Collections.Generic;

    /// <summary>
    /// Stateless entry point: every call recomputes the host kind and builds a new
    /// PackageProcessor, so nothing is shared between calls except the static FilePaths values.
    /// </summary>
    public static class IntegrationProcessor
    {
        #region Public Static Methods

        /// <summary>
        /// Returns the licence result to the caller and does not throw on an invalid or expired
        /// status, unlike the private overload used by ExecuteSpObject. Only url, sourceFolderPath,
        /// csomFactory and licenceFolderPath take part in the result.
        /// </summary>
        public static ILicenceCheckResult CheckLicence(
            string url,
            string clientExecutionFolderPath,
            string clientCodeBaseFolderPath,
            string sourceFolderPath,
            IClientContextFactory csomFactory,
            IHttpClientFactory httpClientFactory,
            string licenceFolderPath)
        {
            // Both locations come from the shared Paths namespace, named in full here; the
            // standalone licence location on the next statement comes from the FilePaths type in
            // scope.
            string programFilesMiverenLicenceCheckLocation = RallaVik.Solutions.Provisioning.Shared.Domain.Paths.FilePaths.ProgramFiles_LicenceCheck_Location;
            string programFilesMiverenDependenciesLocation = RallaVik.Solutions.Provisioning.Shared.Domain.Paths.FilePaths.ProgramFiles_MIVEREN_Dependencies_Location;

            // The licence is checked against the web application URL derived from the given URL,
            // so any URL under the same web application checks the same licence.
            string webAppUrl = UrlHelper.GetWebAppUrl(url);

            // A null, empty or whitespace licenceFolderPath selects GetAndCheckLicence with the
            // standalone roaming licence location; any other value selects CheckLocalLicence on
            // that folder. For example, "  " takes the first branch and "C:\lic" takes the second.
            return string.IsNullOrWhiteSpace(licenceFolderPath)
                ? LicenceClient.GetAndCheckLicence(webAppUrl, csomFactory, FilePaths.Standalone_AppData_Roaming_MIVEREN_Licence_Location, programFilesMiverenLicenceCheckLocation, sourceFolderPath, programFilesMiverenDependenciesLocation)
                : LicenceClient.CheckLocalLicence(webAppUrl, csomFactory, licenceFolderPath, programFilesMiverenLicenceCheckLocation, sourceFolderPath, programFilesMiverenDependenciesLocation);
        }

        /// <summary>
        /// Validates the custom configuration files for the current host without building a
        /// PackageProcessor or contacting a site.
        /// </summary>
        public static IConfigurationCheckResult CheckConfiguration()
        {
            var isDmf = IsDmf();
            // Uses the same Config data type and standalone flag that GetPackageProcessor passes
            // as customFilePathData, so this check looks at the files a package run would read.
            var filePathData = InitialiseFilePathData(DataType.Config, !isDmf);

            return ConfigurationHelper.CheckConfiguration(filePathData, null);
        }

        /// <summary>
        /// Runs one request end to end: host detection, processor setup, context lookup, optional
        /// licence check, then dispatch. Any handler exception, including the
        /// ResponseWarningException thrown for a mismatched object type, reaches the caller.
        /// </summary>
        public static IResult ExecuteSpObject(
            SpObject spObject,
            string clientExecutionFolderPath,
            string clientCodeBaseFolderPath,
            string sourceFolderPath,
            IClientContextFactory csomFactory,
            IHttpClientFactory httpClientFactory,
            string licenceFolderPath)
        {
            bool isDmf = IsDmf();
            bool isMigrator = IsMigrator();

            // Only non-DMF hosts get the roaming store directory. CreateDirectory does nothing
            // when the directory already exists, so repeated calls are harmless.
            if (!isDmf)
            {
                Directory.CreateDirectory(FilePaths.StandaloneAppDataRoamingMiverenStoreLocation);
            }

            // The isDmf flag set above decides the standalone mode, host name and several
            // directories inside GetPackageProcessor, so both must come from the same check.
            PackageProcessor packageProcessor = GetPackageProcessor(clientExecutionFolderPath, clientCodeBaseFolderPath, sourceFolderPath, csomFactory, httpClientFactory, isDmf);
            // The context is resolved before the licence check because that check reads the web
            // application URL from spContext.SpItem.
            SpContext spContext = packageProcessor.GetSpContext(spObject.OperationType, spObject.Url);

            // The licence check is skipped when either the DMF or the migrator assembly is loaded;
            // it runs only when neither is present.
            if (!(isDmf | isMigrator))
            {
                // Make sure that a valid licence is present
                IntegrationProcessor.CheckLicence(spContext, sourceFolderPath, csomFactory, licenceFolderPath);
            }

            // Each case passes the same processor and context; the handler then checks that
            // spObject has the concrete type matching its OperationType.
            switch (spObject.OperationType)
            {
                case OperationType.AddToLibrary:
                    return AddToLibrary(packageProcessor, spContext, spObject);

                case OperationType.AddToSite:
                    return AddToSite(packageProcessor, spContext, spObject);

                case OperationType.AddToSiteCollection:
                    return AddToSiteCollection(packageProcessor, spContext, spObject);

                case OperationType.CreateLibrary:
                    return CreateLibrary(packageProcessor, spContext, spObject);

                case OperationType.CreateSite:
                    return CreateSite(packageProcessor, spContext, spObject);

                case OperationType.CreateSiteCollection:
                    return CreateSiteCollection(packageProcessor, spContext, spObject);

                case OperationType.CreateTeam:
                    return CreateTeam(packageProcessor, spContext, spObject);

                case OperationType.CreateChannel:
                    return CreateChannel(packageProcessor, spContext, spObject);

                case OperationType.CreateDocumentSet:
                    return CreateDocumentSet(packageProcessor, spContext, spObject);
                // An OperationType with no case here is rejected before any package runs.
                default:
                    throw new ResponseWarningException($"Unknown operation type of '{spObject.OperationType}' specified.");
            }
        }

        #endregion Public Static Methods

        #region Private Static Methods

        /// <summary>
        /// Throwing variant used before a package runs: the location choice matches the public
        /// overload, but here an Invalid or Expired status becomes an UnlicensedException. Any
        /// other status lets execution continue.
        /// </summary>
        private static void CheckLicence(SpContext spContext, string sourceFolderPath, IClientContextFactory csomFactory, string licenceFolderPath)
        {
            string programFilesMiverenLicenceCheckLocation = RallaVik.Solutions.Provisioning.Shared.Domain.Paths.FilePaths.ProgramFiles_LicenceCheck_Location;
            string programFilesMiverenDependenciesLocation = RallaVik.Solutions.Provisioning.Shared.Domain.Paths.FilePaths.ProgramFiles_MIVEREN_Dependencies_Location;

            // Same rule as the public overload: a blank licenceFolderPath uses the standalone
            // roaming licence location, otherwise the given folder is checked.
            var licenceValidationResult = string.IsNullOrWhiteSpace(licenceFolderPath)
                ? LicenceClient.GetAndCheckLicence(spContext.SpItem.WebApplicationUrl, csomFactory, FilePaths.Standalone_AppData_Roaming_MIVEREN_Licence_Location, programFilesMiverenLicenceCheckLocation, sourceFolderPath, programFilesMiverenDependenciesLocation)
                : LicenceClient.CheckLocalLicence(spContext.SpItem.WebApplicationUrl, csomFactory, licenceFolderPath, programFilesMiverenLicenceCheckLocation, sourceFolderPath, programFilesMiverenDependenciesLocation);

            // Only these two statuses stop execution; the licence client's message is carried into
            // the exception.
            if (licenceValidationResult.LicenceStatus == LicenceStatus.Invalid ||
                licenceValidationResult.LicenceStatus == LicenceStatus.Expired)
            {
                throw new UnlicensedException(licenceValidationResult.Message);
            }
        }

        /// <summary>
        /// True when the current AppDomain has the DMF assembly loaded; this selects the DMF paths,
        /// host name and extension folder in GetPackageProcessor.
        /// </summary>
        internal static bool IsDmf()
        {
            return AssemblyHelper.CurrentAppDomainContainsDmfAssembly();
        }

        /// <summary>
        /// True when the migrator assembly is loaded; used only to skip the licence check.
        /// </summary>
        internal static bool IsMigrator()
        {
            return AssemblyHelper.CurrentAppDomainContainsMigratorAssembly();
        }

        /// <summary>
        /// Runs a package option that adds components to an existing library, scoped to a site
        /// list.
        /// </summary>
        private static IResult AddToLibrary(PackageProcessor packageProcessor, SpContext spContext, SpObject spObject)
        {
            // The `as` cast yields null for any other runtime type, so a request whose
            // OperationType and object type disagree ends in a warning, not an
            // InvalidCastException.
            SpAddToLibrary spAddToLibrary = spObject as SpAddToLibrary;
            if (spAddToLibrary == null)
            {
                throw new ResponseWarningException("The object provided is not a 'SpAddToLibrary' object.");
            }

            // Across the operation methods only Key, Title, OptionType and SpScope change;
            // DataType is always Package and Options is always an empty list.
            UIMenu uiMenu = new UIMenu
            {
                DataType = DataType.Package,
                Key = "ADD_LIBRARY_FEATURES",
                Title = "Add Library Components",
                OptionType = UIOptionType.Add,
                SpScope = SpScope.SiteList,
                Options = new System.Collections.Generic.List<UIOption>()
            };

            // All four flags are false here; only CreateSiteCollection and AddToSiteCollection set
            // any of them.
            PackageParameters parameters = new PackageParameters(packageProcessor.CsomHelper, packageProcessor.HttpClientHelper, uiMenu, spContext.SpItem, false, false, false, false);

            return packageProcessor.ExecutePackageOption(spAddToLibrary.PackageKey, spAddToLibrary.OptionKey, spContext.SpItem, parameters);
        }

        /// <summary>
        /// Same flow as AddToLibrary, but the menu is scoped to a site and the request must be an
        /// SpAddToSite.
        /// </summary>
        private static IResult AddToSite(PackageProcessor packageProcessor, SpContext spContext, SpObject spObject)
        {
            SpAddToSite spAddToLibrary = spObject as SpAddToSite;
            if (spAddToLibrary == null)
            {
                throw new ResponseWarningException("The object provided is not a 'SpAddToSite' object.");
            }

            UIMenu uiMenu = new UIMenu
            {
                DataType = DataType.Package,
                Key = "ADD_SITE_FEATURES",
                Title = "Add Site Components",
                OptionType = UIOptionType.Add,
                SpScope = SpScope.Site,
                Options = new System.Collections.Generic.List<UIOption>()
            };

            PackageParameters parameters = new PackageParameters(packageProcessor.CsomHelper, packageProcessor.HttpClientHelper, uiMenu, spContext.SpItem, false, false, false, false);

            return packageProcessor.ExecutePackageOption(spAddToLibrary.PackageKey, spAddToLibrary.OptionKey, spContext.SpItem, parameters);
        }

        /// <summary>
        /// Adds components at site collection scope; the only add operation that passes true flags
        /// into PackageParameters.
        /// </summary>
        private static IResult AddToSiteCollection(PackageProcessor packageProcessor, SpContext spContext, SpObject spObject)
        {
            SpAddToSiteCollection spAddToSiteCollection = spObject as SpAddToSiteCollection;
            if (spAddToSiteCollection == null)
            {
                throw new ResponseWarningException("The object provided is not a 'SpAddToSiteCollection' object.");
            }

            UIMenu uiMenu = new UIMenu
            {
                DataType = DataType.Package,
                Key = "ADD_SITECOLLECTION_FEATURES",
                Title = "Add Site Collection Components",
                OptionType = UIOptionType.Add,
                SpScope = SpScope.SiteCollection,
                Options = new System.Collections.Generic.List<UIOption>()
            };

            // The third flag is fixed to true and the fourth carries the request's Repair value,
            // so a repair run is only possible through this operation.
            PackageParameters parameters = new PackageParameters(packageProcessor.CsomHelper, packageProcessor.HttpClientHelper, uiMenu, spContext.SpItem, false, false, true, spAddToSiteCollection.Repair);

            return packageProcessor.ExecutePackageOption(spAddToSiteCollection.PackageKey, spAddToSiteCollection.OptionKey, spContext.SpItem, parameters);
        }

        /// <summary>
        /// Creates a library by handing the package a GenericSiteList built from the request's name
        /// and description and the context's URL segment.
        /// </summary>
        private static IResult CreateLibrary(PackageProcessor packageProcessor, SpContext spContext, SpObject spObject)
        {
            SpList spLibrary = spObject as SpList;
            if (spLibrary == null)
            {
                throw new ResponseWarningException("The object provided is not a 'SpList' object.");
            }

            UIMenu uiMenu = new UIMenu
            {
                DataType = DataType.Package,
                Key = "CREATE_LIBRARY",
                Title = "New Library",
                OptionType = UIOptionType.Create,
                SpScope = SpScope.SiteList,
                Options = new System.Collections.Generic.List<UIOption>()
            };

            PackageParameters parameters = new PackageParameters(packageProcessor.CsomHelper, packageProcessor.HttpClientHelper, uiMenu, spContext.SpItem, false, false, false, false);

            // The URL segment is trimmed of surrounding whitespace; a null segment stays null
            // because of the ?. operator instead of throwing.
            GenericSiteList genericSiteList = new GenericSiteList(spLibrary.Description, "101", spLibrary.Name, spContext.UrlSegment?.Trim());

            parameters.Add(genericSiteList);

            return packageProcessor.ExecutePackageOption(spLibrary.PackageKey, spLibrary.OptionKey, spContext.SpItem, parameters);
        }

        /// <summary>
        /// Creates a site by adding a GenericSite with no base template to the parameters.
        /// </summary>
        private static IResult CreateSite(PackageProcessor packageProcessor, SpContext spContext, SpObject spObject)
        {
            SpSite spSite = spObject as SpSite;
            if (spSite == null)
            {
                throw new ResponseWarningException("The object provided is not a 'SpSite' object.");
            }

            UIMenu uiMenu = new UIMenu
            {
                DataType = DataType.Package,
                Key = "CREATE_SITE",
                Title = "New Site",
                OptionType = UIOptionType.Create,
                SpScope = SpScope.Site,
                Options = new System.Collections.Generic.List<UIOption>()
            };

            PackageParameters parameters = new PackageParameters(packageProcessor.CsomHelper, packageProcessor.HttpClientHelper, uiMenu, spContext.SpItem, false, false, false, false);

            // The language is passed only when LanguageId is above 1000, as a string; for example
            // 1500 becomes "1500", while 0 or 500 become null.
            GenericSite genericSite = new GenericSite(
                baseSiteTemplate: null,
                description: spSite.Description,
                language: spSite.LanguageId > 1000 ? spSite.LanguageId.ToString() : null,
                title: spSite.Title,
                urlSegment: spContext.UrlSegment?.Trim());

            parameters.Add(genericSite);

            return packageProcessor.ExecutePackageOption(spSite.PackageKey, spSite.OptionKey, spContext.SpItem, parameters);
        }

        /// <summary>
        /// Creates a site collection at web application scope, with the current user as the main
        /// user and any requested administrators added.
        /// </summary>
        private static IResult CreateSiteCollection(PackageProcessor packageProcessor, SpContext spContext, SpObject spObject)
        {
            SpSiteCollection spSiteCollection = spObject as SpSiteCollection;
            if (spSiteCollection == null)
            {
                throw new ResponseWarningException("The object provided is not a 'SpSiteCollection' object.");
            }

            UIMenu uiMenu = new UIMenu
            {
                DataType = DataType.Package,
                Key = "CREATE_SITECOLLECTION",
                Title = "New Site Collection",
                OptionType = UIOptionType.Create,
                SpScope = SpScope.WebApplication,
                Options = new System.Collections.Generic.List<UIOption>()
            };

            // The first flag is always true here and the second follows the request's IncludeList
            // value.
            PackageParameters parameters = new PackageParameters(packageProcessor.CsomHelper, packageProcessor.HttpClientHelper, uiMenu, spContext.SpItem, true, spSiteCollection.IncludeList, false, false);

            // The current user is read from the target web application; its claim is then used to
            // prefix every extra administrator.
            SpUser spUser = SharePointHelper.GetCurrentUser(packageProcessor.CsomHelper, spContext.SpItem.WebApplicationUrl);

            // A null Administrators list leaves this empty, so the site collection is created with
            // only the current user.
            var additionalAdministrators = new List<SpUser>();
            if (spSiteCollection.Administrators != null)
            {
                foreach (string administrator in spSiteCollection.Administrators)
                {
                    // Each plain name gets the current user's claim prefix and its own cloned
                    // claim object, so the entries do not share one claim instance.
                    additionalAdministrators.Add(new SpUser(loginName: spUser.SpClaim.AddClaimPrefix(administrator), administrator, spUser.GetCloneSpClaim()));
                }
            }

            // TimezoneId is cast to int because GenericSiteCollection takes a plain integer for
            // the time zone.
            GenericSiteCollection genericSiteCollection = new GenericSiteCollection(
                spSiteCollection.Title,
                spSiteCollection.SiteTemplate,
                spUser,
                additionalAdministrators,
                spContext.UrlSegment?.Trim(),
                spSiteCollection.HubSiteUrl,
                (int)spSiteCollection.TimezoneId,
                spSiteCollection.LanguageId,
                spSiteCollection.StorageInGigabytes);

            parameters.Add(genericSiteCollection);

            return packageProcessor.ExecutePackageOption(spSiteCollection.PackageKey, spSiteCollection.OptionKey, spContext.SpItem, parameters);
        }

        /// <summary>
        /// Creates a team and makes sure the current user is always one of its owners.
        /// </summary>
        private static IResult CreateTeam(PackageProcessor packageProcessor, SpContext spContext, SpObject spObject)
        {
            TmTeam tmTeam = spObject as TmTeam;
            if (tmTeam == null)
            {
                throw new ResponseWarningException("The object provided is not a 'TmTeam' object.");
            }

            UIMenu uiMenu = new UIMenu
            {
                DataType = DataType.Package,
                Key = "CREATE_TEAM",
                Title = "New Team",
                OptionType = UIOptionType.Create,
                SpScope = SpScope.WebApplication,
                Options = new System.Collections.Generic.List<UIOption>()
            };

            PackageParameters parameters = new PackageParameters(packageProcessor.CsomHelper, packageProcessor.HttpClientHelper, uiMenu, spContext.SpItem, false, false, false, false);

            // The current user is looked up on the context's web application URL and becomes the
            // first owner entry.
            SpUser spUser = SharePointHelper.GetCurrentUser(packageProcessor.CsomHelper, spContext.SpItem.WebApplicationUrl);
            // Keys are upper-cased login names, so owners that differ only in letter case count as
            // one; the value keeps the first spelling seen.
            var ownerDictionary = new Dictionary<string, string>() { { spUser.DecodedLoginName.ToUpper(), spUser.DecodedLoginName } };
            if (tmTeam.Owners != null)
            {
                // For example, with current user "dom\Ann" and Owners ["DOM\ANN", "dom\Ben"], the
                // first entry is skipped and the result holds "dom\Ann" and "dom\Ben".
                foreach (string owner in tmTeam.Owners)
                {
                    if (!ownerDictionary.ContainsKey(owner.ToUpper()))
                    {
                        ownerDictionary.Add(owner.ToUpper(), owner);
                    }
                }
            }
            // This writes back into the caller's TmTeam, so the request object holds the merged
            // owner list after the call.
            tmTeam.Owners = ownerDictionary.Values.ToArray();

            // The team object itself, with the merged owners, is what the package receives.
            parameters.Add(tmTeam);

            return packageProcessor.ExecutePackageOption(tmTeam.PackageKey, tmTeam.OptionKey, spContext.SpItem, parameters);
        }

        /// <summary>
        /// Creates a channel by passing the TmChannel unchanged to the package, with the menu
        /// scoped to a site.
        /// </summary>
        private static IResult CreateChannel(PackageProcessor packageProcessor, SpContext spContext, SpObject spObject)
        {
            TmChannel tmChannel = spObject as TmChannel;
            if (tmChannel == null)
            {
                throw new ResponseWarningException("The object provided is not a 'TmChannel' object.");
            }

            UIMenu uiMenu = new UIMenu
            {
                DataType = DataType.Package,
                Key = "CREATE_CHANNEL",
                Title = "New Channel",
                OptionType = UIOptionType.Create,
                SpScope = SpScope.Site,
                Options = new System.Collections.Generic.List<UIOption>()
            };

            PackageParameters parameters = new PackageParameters(packageProcessor.CsomHelper, packageProcessor.HttpClientHelper, uiMenu, spContext.SpItem, false, false, false, false);

            parameters.Add(tmChannel);

            // spObject and tmChannel are the same instance here, so the keys read are the
            // channel's own.
            return packageProcessor.ExecutePackageOption(spObject.PackageKey, spObject.OptionKey, spContext.SpItem, parameters);
        }

        /// <summary>
        /// Adds a document set within a list scope; the menu uses the Add option type even though
        /// the key names a creation.
        /// </summary>
        public static IResult CreateDocumentSet(PackageProcessor packageProcessor, SpContext spContext, SpObject spObject)
        {
            SpDocumentSet documentSet = spObject as SpDocumentSet;
            if (documentSet == null)
            {
                throw new ResponseWarningException("The object provided is not a 'SpDocumentSet' object.");
            }

            UIMenu uiMenu = new UIMenu
            {
                DataType = DataType.Package,
                Key = "CREATE_DOCUMENTSET",
                Title = "Create Document Set",
                OptionType = UIOptionType.Add,
                SpScope = SpScope.SiteList,
                Options = new System.Collections.Generic.List<UIOption>()
            };

            PackageParameters parameters = new PackageParameters(packageProcessor.CsomHelper, packageProcessor.HttpClientHelper, uiMenu, spContext.SpItem, false, false, false, false);

            // The request object is passed to the package unchanged, with no extra lookup of the
            // current user.
            parameters.Add(documentSet);

            return packageProcessor.ExecutePackageOption(documentSet.PackageKey, documentSet.OptionKey, spContext.SpItem, parameters);
        }

        /// <summary>
        /// Builds a processor whose settings depend on isDmf: standalone mode, host name ("DMS" or
        /// "API"), extension folder and licence directory all switch on it. The export, output,
        /// diagnostics, payload and configuration directories are the same for both hosts.
        /// </summary>
        private static PackageProcessor GetPackageProcessor(
            string clientExecutionFolderPath,
            string clientCodeBaseFolderPath,
            string sourceFolderPath,
            IClientContextFactory csomFactory,
            IHttpClientFactory httpClientFactory,
            bool isDmf)
        {
            // Built-in file data is always read with standalone false, while custom configuration
            // data uses standalone only for non-DMF hosts. Extension and DMF licence directories
            // are null outside DMF.
            return new PackageProcessor(
                standalone: !isDmf,
                standaloneLicenceDirectory: FilePaths.Standalone_AppData_Roaming_MIVEREN_Licence_Location,
                hostApplicationName: isDmf ? "DMS" : "API",
                hostApplicationVersion: "Not Applicable",
                clientExecutionFolderPath: clientExecutionFolderPath,
                clientCodeBaseFolderPath: clientCodeBaseFolderPath,
                sourceFolderPath: sourceFolderPath,
                builtInFilePathData: InitialiseFilePathData(DataType.BuiltIn, false),
                customFilePathData: InitialiseFilePathData(DataType.Config, !isDmf),
                pnpVersion: "3.19.2003.0",
                extensionsSubFolderPath: isDmf ? FilePaths.ExtensionSubFolder_Path : null,
                exportDirectory: FilePaths.Standalone_Export_Location,
                outputDirectory: FilePaths.Standalone_Output_Location,
                licenceDirectory: isDmf ? FilePaths.AppData_Roaming_DMF_Licence_Location : null,
                diagnosticsDirectory: FilePaths.Standalone_Diagnostics_Location,
                payloadSourceDirectory: FilePaths.Payload_Source_Location,
                payloadDestinationRootDirectory: FilePaths.Payload_Destination_Location,
                configurationSourceDirectory: FilePaths.Configuration_Source_Location,
                clientContextFactory: csomFactory,
                httpClientFactory: httpClientFactory);
        }

        /// <summary>
        /// Gathers every data file location for one data type and standalone flag into a
        /// FilePathData.
        /// </summary>
        private static FilePathData InitialiseFilePathData(DataType dataType, bool standalone)
        {
            // Each path is asked of FilePaths with the same two arguments, so all files in one
            // FilePathData come from one consistent location set.
            return new FilePathData(
                packages_FilePath: FilePaths.Packages_FilePath(dataType, standalone),
                deleteSiteLists_FilePath: FilePaths.DeleteSiteLists_FilePath(dataType, standalone),
                findSiteList_FilePath: FilePaths.FindSiteList_FilePath(dataType, standalone),
                siteCollections_FilePath: FilePaths.SiteCollections_FilePath(dataType, standalone),
                siteContentTypes_AdditionalSettings_FilePath: FilePaths.SiteContentTypes_AdditionalSettings_FilePath(dataType, standalone),
                siteListContents_FilePath: FilePaths.SiteListContents_FilePath(dataType, standalone),
                siteListItems_FilePath: FilePaths.SiteListItems_FilePath(dataType, standalone),
                siteLists_AdditionalSettings_FilePath: FilePaths.SiteLists_AdditionalSettings_FilePath(dataType, standalone),
                siteLists_CalculatedColumns_FilePath: FilePaths.SiteLists_CalculatedColumns_FilePath(dataType, standalone),
                siteLists_ColumnDefaultValues_FilePath: FilePaths.SiteLists_ColumnDefaultValues_FilePath(dataType, standalone),
                siteLists_ContentTypes_AddColumns_FilePath: FilePaths.SiteLists_ContentTypes_AddColumns_FilePath(dataType, standalone),
                siteLists_ContentTypes_HideColumns_FilePath: FilePaths.SiteLists_ContentTypes_HideColumns_FilePath(dataType, standalone),
                siteLists_ContentTypes_RequiredColumns_FilePath: FilePaths.SiteLists_ContentTypes_RequiredColumns_FilePath(dataType, standalone),
                siteLists_DeleteContentTypes_FilePath: FilePaths.SiteLists_DeleteContentTypes_FilePath(dataType, standalone),
                siteLists_DeleteViews_FilePath: FilePaths.SiteLists_DeleteViews_FilePath(dataType, standalone),
                sites_FilePath: FilePaths.Sites_FilePath(dataType, standalone),
                teams_FilePath: FilePaths.Teams_FilePath(dataType, standalone),
                channels_FilePath: FilePaths.Channels_FilePath(dataType, standalone),
                siteColumns_FilePath: FilePaths.SiteColumns_FilePath(dataType, standalone),
                siteContentTypes_FilePath: FilePaths.SiteContentTypes_FilePath(dataType, standalone),
                siteCollectionFeatures_FilePath: FilePaths.SiteCollectionFeatures_FilePath(dataType, standalone),
                siteLists_FilePath: FilePaths.SiteLists_FilePath(dataType, standalone),
                termSets_FilePath: FilePaths.TermSets_FilePath(dataType, standalone),
                ruleUI_FilePath: FilePaths.RuleUI_FilePath(dataType, standalone),
                ui_FilePath: FilePaths.UI_FilePath(dataType, standalone),
                searchConfigurations_FilePath: FilePaths.SearchConfigurations_FilePath(dataType, standalone));
        }

        #endregion Private Static Methods
    }
}
