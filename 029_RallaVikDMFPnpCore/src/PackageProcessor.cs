/*
 * Drives three operations against SharePoint: running one package option, filtering a UI menu down
 * to the options that can work, and exporting a template. Each operation builds its own context
 * from the settings the constructor stores, loads it, works through it and writes that context's
 * diagnostics in a finally block. A package run validates and checks for discrepancies before
 * calling the provisioning classes in a fixed order. ExecuteTemplate, which takes that
 * PackageContext, wraps PnP XML into a file and applies it through the shared PnpClient. Progress
 * is created once per package run and is read by the UI notification methods whenever a
 * ProgressDelegate is set.
 */
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Data;
using RallaVik.DMF.PnpCore.Domain.Discrepancy;
using RallaVik.DMF.PnpCore.Domain.Export;
using RallaVik.DMF.PnpCore.Domain.Progress;
using RallaVik.DMF.PnpCore.Domain.Response;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.DMF.PnpCore.Provision;
using RallaVik.DMF.PnpCore.Validate;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.Shared.Domain.Catalogue;
using RallaVik.Solutions.Provisioning.Shared.Domain.Response;
using RallaVik.Solutions.Provisioning.Shared.Domain.SP;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text;

namespace RallaVik.DMF.PnpCore
{
    public class PackageProcessor
    {
        /// <summary>
        /// Namespace string of this class, resolved once when the type is initialised.
        /// </summary>
        public static readonly string Namespace = typeof(PackageProcessor).Namespace;

        //Host Application Details
        private readonly bool _standalone;
        private readonly string _standaloneLicenceDirectory;
        private readonly string _hostApplicationName;
        private readonly string _hostApplicationVersion;

        /// <summary>
        /// Both path data objects are handed unchanged to every package, UI and export context
        /// created below.
        /// </summary>
        public readonly FilePathData BuiltInFilePathData;
        public readonly FilePathData CustomFilePathData;
        /// <summary>
        /// Passed only to ExportContext in ExecuteExport.
        /// </summary>
        private readonly string _exportDirectory;
        /// <summary>
        /// ExecuteTemplate writes its template XML files here, and the directory is emptied at the
        /// start of every ExecutePackageOption call, so these files last for one package run.
        /// </summary>
        private readonly string _outputDirectory;
        /// <summary>
        /// Passed only to UIContext in ExecuteUIFiltering.
        /// </summary>
        private readonly string _licenceDirectory;
        /// <summary>
        /// Created in the constructor so that every context can later write its diagnostics file
        /// here.
        /// </summary>
        private readonly string _diagnosticsDirectory;

        /// <summary>
        /// The factories are passed into each context, while the helpers wrapping them are built
        /// once in the constructor and used here for direct lookups such as root web URLs and
        /// SharePoint versions.
        /// </summary>
        internal IClientContextFactory ClientContextFactory { get; }
        internal CsomHelper CsomHelper { get; }

        internal IHttpClientFactory HttpClientFactory { get; }
        internal HttpClientHelper HttpClientHelper { get; }

        //UI Notification
        public ProgressDelegate ProgressDelegate { get; set; }
        /// <summary>
        /// Assigned only in ExecutePackageOption, after the context has loaded. The two
        /// notification methods below dereference it whenever ProgressDelegate is set, so it must
        /// exist before they run with a delegate.
        /// </summary>
        Progress Progress { get; set; }
        /// <summary>
        /// Does nothing when no delegate is subscribed; otherwise it stores the message on Progress
        /// and passes the whole Progress object to the delegate with the given type.
        /// </summary>
        public void UpdateUIMessage(string message, ProgressType progressType = ProgressType.UpdateMessage)
        {
            if (ProgressDelegate != null)
            {
                Progress.UpdateMessage(message);
                ProgressDelegate(this.Progress, progressType);
            }
        }
        /// <summary>
        /// Calls Progress.Increment with componentsProcessed before notifying, so the delegate
        /// receives Progress after that update.
        /// </summary>
        public void IncrementUIProgress(int componentsProcessed, ProgressType progressType = ProgressType.LogIncrement)
        {
            if (ProgressDelegate != null)
            {
                Progress.Increment(componentsProcessed);
                ProgressDelegate(this.Progress, progressType);
            }
        }

        //helpers
        private PnpClient PnpClient { get; }

        public string PayloadSourceDirectory { get; }

        public string PayloadDestinationRootDirectory { get; }

        public string ConfigurationSourceDirectory { get; }

        readonly char _forwardslash = '/';
        public PackageProcessor(
            bool standalone,
            string standaloneLicenceDirectory,
            string hostApplicationName,
            string hostApplicationVersion,
            string clientExecutionFolderPath,
            string clientCodeBaseFolderPath,
            string sourceFolderPath,
            FilePathData builtInFilePathData,
            FilePathData customFilePathData,
            string pnpVersion,
            string extensionsSubFolderPath,
            string exportDirectory,
            string outputDirectory,
            string licenceDirectory,
            string diagnosticsDirectory,
            string payloadSourceDirectory,
            string payloadDestinationRootDirectory,
            string configurationSourceDirectory,
            IClientContextFactory clientContextFactory,
            IHttpClientFactory httpClientFactory)
        {
            this.ClientContextFactory = clientContextFactory;
            this.CsomHelper = new CsomHelper(clientContextFactory);

            this.HttpClientFactory = httpClientFactory;
            this.HttpClientHelper = new HttpClientHelper(httpClientFactory);

            this._standalone = standalone;
            this._standaloneLicenceDirectory = standaloneLicenceDirectory;
            this._hostApplicationName = hostApplicationName;
            this._hostApplicationVersion = hostApplicationVersion;
            this.BuiltInFilePathData = builtInFilePathData;
            this.CustomFilePathData = customFilePathData;
            this.PnpClient = new PnpClient(pnpVersion, extensionsSubFolderPath, standalone, clientExecutionFolderPath, clientCodeBaseFolderPath, sourceFolderPath, this.ClientContextFactory);
            this._exportDirectory = exportDirectory;
            this._outputDirectory = outputDirectory;
            this._licenceDirectory = licenceDirectory;
            this.PayloadSourceDirectory = payloadSourceDirectory;
            this._diagnosticsDirectory = diagnosticsDirectory;
            this.PayloadDestinationRootDirectory = payloadDestinationRootDirectory;
            this.ConfigurationSourceDirectory = configurationSourceDirectory;
            // Runs at construction so that diagnostics can be written even if the first operation
            // fails.
            IOHelper.EnsureDirectoryExists(this._diagnosticsDirectory);
        }

        /// <summary>
        /// Turns an operation and the URL the user acted on into the SpItem the option applies to,
        /// plus an identifier string. The identifier is the last URL segment for feature and create
        /// operations and empty otherwise. SharePoint is queried only for AddToSite and the web
        /// feature cases, which need the root web URL.
        /// </summary>
        public SpContext GetSpContext(OperationType operationType, string url)
        {
            // Every case below passes this web application URL as the fourth SpItem argument.
            var webAppUrl = UrlHelper.GetWebAppUrl(url);

            switch (operationType)
            {
                case OperationType.AddToSiteCollection:
                case OperationType.UpgradeSiteCollection:
                    //optionScope = scope + siteCollectionUrl
                    var siteCollectionUrl = url.TrimEnd(_forwardslash);
                    var siteCollectionSpItem = new SpItem(SpScope.SiteCollection, siteCollectionUrl, siteCollectionUrl, webAppUrl);
                    return new SpContext(siteCollectionSpItem, string.Empty);
                case OperationType.AddWebApplicationFeature:
                case OperationType.RemoveWebApplicationFeature:
                    //optionScope = scope + webAppurl + safeFeatureIdentifier
                    var safeFeatureIdentifier = UrlHelper.GetLastSegment(url);
                    var webApplicationSpItem = new SpItem(SpScope.WebApplication, webAppUrl, string.Empty, webAppUrl);
                    return new SpContext(webApplicationSpItem, safeFeatureIdentifier);
                case OperationType.AddToSite:
                    //optionScope = scope + siteUrl
                    var trimmedUrl = url.TrimEnd(_forwardslash);
                    // Looks up the root web of the given URL through the HTTP helper; both sides
                    // are trimmed and compared case-insensitively.
                    var rootWebUrl = SharePointHelper.GetRootWebUrl(this.HttpClientHelper, trimmedUrl).TrimEnd(_forwardslash);
                    if (rootWebUrl.Equals(trimmedUrl, StringComparison.OrdinalIgnoreCase))
                    {
                        //if optionScope is used on the Root Web, then throw a warning stating that they need to use AddToSiteCollection instead
                        throw new ResponseWarningException($"The AddToSite operation cannot run on the root site '{trimmedUrl}', please use the AddToSiteCollection operation instead");
                    }
                    var siteSpItem = new SpItem(SpScope.Site, trimmedUrl, trimmedUrl, webAppUrl);
                    return new SpContext(siteSpItem, string.Empty);
                case OperationType.AddWebFeature:
                case OperationType.RemoveWebFeature:
                    //optionScope = scope + webUrl + safeFeatureIdentifier
                    var safeFeaturePlusWebUrlIdentifier = UrlHelper.GetLastSegment(url);
                    var webUrl = UrlHelper.GetParentUrl(url);
                    var associatedSiteCollectionUrl = SharePointHelper.GetRootWebUrl(this.HttpClientHelper, webUrl).TrimEnd(_forwardslash);
                    SpItem webSpItem;
                    // A web that is its site collection's root is treated as a site collection
                    // whose parent is itself; any other web becomes a site whose parent is one
                    // level up.
                    if (associatedSiteCollectionUrl.Equals(webUrl, StringComparison.OrdinalIgnoreCase))
                    {
                        webSpItem = new SpItem(SpScope.SiteCollection, associatedSiteCollectionUrl, associatedSiteCollectionUrl, webAppUrl);
                    }
                    else
                    {
                        var webParentUrl = UrlHelper.GetParentUrl(webUrl);
                        webSpItem = new SpItem(SpScope.Site, webUrl, webParentUrl, webAppUrl);
                    }
                    return new SpContext(webSpItem, safeFeaturePlusWebUrlIdentifier);
                case OperationType.AddSiteListView:
                case OperationType.CreateSiteListForumSubfolder:
                case OperationType.AddToLibrary:
                case OperationType.CreateDocumentSet:
                    //optionScope = scope + siteListUrl
                    var siteListUrl = url.TrimEnd(_forwardslash);
                    var siteListParentUrl = UrlHelper.GetParentUrl(siteListUrl);
                    var siteListSpItem = new SpItem(SpScope.SiteList, siteListUrl, siteListParentUrl, webAppUrl);
                    return new SpContext(siteListSpItem, string.Empty);
                case OperationType.CreateLibrary:
                case OperationType.CreateSite:
                    //optionScope = scope + parentSiteUrl + urlSegment of the new list or site
                    var newItemUrl = url.TrimEnd(_forwardslash);
                    // The new list or site does not exist yet, so its parent becomes the SpItem
                    // with Site scope, and the new URL segment is returned as the identifier.
                    var newItemParentUrl = UrlHelper.GetParentUrl(newItemUrl);
                    return new SpContext(new SpItem(SpScope.Site, newItemParentUrl, newItemParentUrl, webAppUrl), UrlHelper.GetLastSegment(newItemUrl));
                case OperationType.CreateChannel:
                    //optionScope = scope + teamSiteUrl
                    var teamSiteUrl = url.TrimEnd(_forwardslash);
                    return new SpContext(new SpItem(SpScope.Site, teamSiteUrl, teamSiteUrl, webAppUrl), string.Empty);
                case OperationType.CreateSiteCollection:
                case OperationType.CreateTeam:
                    //optionScope = scope + webAppUrl + urlSegment of the new site collection
                    return new SpContext(new SpItem(SpScope.WebApplication, webAppUrl, string.Empty, webAppUrl), UrlHelper.GetLastSegment(url.TrimEnd(_forwardslash)));
                // Any operation type not listed, including values outside the enum, throws here.
                default:
                    throw new ArgumentException($"Invalid argument, operation type is not a valid enum", nameof(operationType));
            }
        }

        /// <summary>
        /// Runs one option of one package against spItem and returns the provisioning result.
        /// Failures are logged to the context diagnostics and then propagate to the caller, unlike
        /// ExecuteUIFiltering, which returns its errors inside the response.
        /// </summary>
        public IResult ExecutePackageOption(
            string packageKey,
            string optionKey,
            SpItem spItem,
            PackageParameters parameters)
        {
            // Declared outside the try so the catch and finally can reach it. It stays null when
            // key validation fails, so those failures write no diagnostics file.
            PackageContext context = null;
            try
            {

                if (string.IsNullOrWhiteSpace(packageKey))
                {
                    throw new ArgumentException("The PackageKey has not been provided", nameof(packageKey));
                }

                if (string.IsNullOrWhiteSpace(optionKey))
                {
                    throw new ArgumentException("The OptionKey has not been provided", nameof(optionKey));
                }

                //---GENERAL HOUSE KEEPING---
                IOHelper.CleanDirectory(_outputDirectory);

                //get the IoContext flattened, only called once
                context = new PackageContext(_standalone, _standaloneLicenceDirectory, _hostApplicationName, _hostApplicationVersion, this.PnpClient.Version, packageKey, optionKey, spItem, parameters, this.BuiltInFilePathData, this.CustomFilePathData, _diagnosticsDirectory, ClientContextFactory, HttpClientFactory);
                // The header lines are added before Load, so they are recorded even if loading
                // fails.
                context.DiagnosticsAppendLine($"Host Application Name: {_hostApplicationName}");
                context.DiagnosticsAppendLine($"Host Application Version: {_hostApplicationVersion}");
                context.DiagnosticsAppendLine($"PnP Version: {this.PnpClient.Version}");
                context.DiagnosticsAppendLine($"SharePoint Item Url: {spItem.ItemUrl}");
                context.DiagnosticsAppendLine($"SharePoint Item Scope: {SharePointHelper.SpScopeToString(spItem.ItemSpScope)}");
                context.DiagnosticsAppendLine($"Package Key: {context.PackageKey}");
                context.DiagnosticsAppendLine($"Option Key: {context.OptionKey}");
                context.DiagnosticsAddMinorDivider();
                // Must run before Progress is built from the context and before IsRepair is read.
                context.Load();

                // UpdateUIMessage and IncrementUIProgress use this Progress for the rest of the
                // run.
                this.Progress = new Progress(context);
                if (context.IsRepair)
                {
                    context.DiagnosticsAddMinorDivider();
                    context.DiagnosticsAppendLine("Running in Repair Mode");
                    context.DiagnosticsAddMinorDivider();
                }

                var result = ExecutePackageContext(context);

                return result;
            }
            catch (Exception ex)
            {
                // The null check covers failures before the context exists; the bare throw
                // rethrows ex with its original stack trace.
                context?.DiagnosticsAddException(ex);
                throw;
            }
            finally
            {
                // Runs on success and on failure, passing this method's name,
                // ExecutePackageOption, to the diagnostics writer.
                context?.WriteDiagnosticMessagesToFile(MethodBase.GetCurrentMethod().Name);
            }
        }

        /// <summary>
        /// Validation and the discrepancy check both run before the first provisioning call, so an
        /// exception from either stops the run before any Provision step executes.
        /// </summary>
        private IResult ExecutePackageContext(PackageContext context)
        {
            List<ResultComponent> resultComponents = new List<ResultComponent>();

            //validate components up front before making changes for the given input
            ValidateAndSkipComponents(context);
            CheckForDiscrepancies(context);

            //---INSTALL---
            ProvisionTeam.Execute(this, context, resultComponents);
            // Only the steps that are given resultComponents can add entries to the returned
            // result.
            ProvisionChannel.Execute(this, context, resultComponents);
            ProvisionSiteCollection.Execute(this, context, resultComponents);
            // The steps run in sequence: the site collection is provisioned and validated before
            // term sets, features, site columns and content types are applied, and sites, lists,
            // list content and search configuration follow after those.
            ValidateSiteCollection.AllChecks(this, context);
            ProvisionTermSets.Execute(this, context);
            ProvisionSiteCollectionFeatures.Execute(this, context);
            ProvisionSiteColumns.Execute(this, context);
            ProvisionContentTypes.Execute(this, context);
            ProvisionSite.Execute(this, context, resultComponents);
            ProvisionList.Execute(this, context, resultComponents);
            ProvisionListContent.Execute(this, context);
            ProvisionSearchConfiguration.Execute(this, context);

            UpdateUIMessage("Finished");

            //---BUILD RESPONSE---
            Result result = new Result();
            // Reached only when no step threw, so the result is always marked successful with an
            // empty message; failures reach the caller as exceptions instead.
            result.Successful = true;
            result.Message = string.Empty;
            var resultArray = resultComponents.ToArray();
            result.ResultComponents = resultArray;
            return result;
        }

        /// <summary>
        /// Logs the start of validation and lets the context validate and mark components to skip
        /// using Progress. It then reports Progress.CountComponentsSkipped as an increment of type
        /// LogValidation.
        /// </summary>
        private void ValidateAndSkipComponents(PackageContext context)
        {
            this.UpdateUIMessage("Validating", ProgressType.LogStart);

            context.ValidateAndSkipComponents(this.Progress);

            this.IncrementUIProgress(this.Progress.CountComponentsSkipped, ProgressType.LogValidation);

        }

        /// <summary>
        /// This method investigates the existing condition of the environment to ensure
        /// that a user only sees options which will actually work.
        /// </summary>
        /// <param name="context"></param>
        private void CheckForDiscrepancies(PackageContext context)
        {
            //we are going to check for discrepancies that are about to occur.
            var existingData = new ExistingData(this.CsomHelper, this.HttpClientHelper);
            // Compares the chosen menu item, package and option against existing data, which is
            // read through the CSOM and HTTP helpers.
            var discrepancyResult = context.CheckUIOptionForDiscrepancies(context.Parameters.GetMenuItem(), context.PackageKey, context.OptionKey, existingData);
            if (discrepancyResult.DiscrepanciesDetected())
            {
                // Runs before the report is read for the exception message.
                discrepancyResult.CandidateForBackwardCompatibility();
                //the test here is not to complete an installation if there are discrepancies
                throw new ProvisioningException(discrepancyResult.DiscrepancyReport.GetReport());
            }
        }

        /// <summary>
        /// Wraps the template XML, writes it to the output directory under fileNameMinusExtension,
        /// picks the target URL from spScope, and applies the file through PnpClient with the given
        /// handler flags under RetryHelper. Any failure, including an unsupported scope, is
        /// rethrown as a ProvisioningException that names the file and carries the original
        /// exception as its inner exception.
        /// </summary>
        public void ExecuteTemplate(SpScope spScope, string xml, string baseSiteTemplate, string templateScope, string fileNameMinusExtension, bool updateUiMessage, int defaultHandlersToProcess, PackageContext context)
        {
            string url;
            string templateFilePath;
            try
            {
                if (updateUiMessage)
                {
                    this.UpdateUIMessage($"Applying {fileNameMinusExtension}.xml");
                }

                var wrappedXml = PnpTemplateHelper.AddTemplateWrapperXml(xml, baseSiteTemplate, templateScope);
                templateFilePath = IOHelper.WriteToXmlFile(wrappedXml, this._outputDirectory, fileNameMinusExtension);

                url = null;
                switch (spScope)
                {
                    case SpScope.Tenant:
                        url = SharePointHelper.GetOffice365SharePointAdminUrl(context.WebApplicationUrl);
                        break;
                    case SpScope.SiteCollection:
                        if (context.CreatedSiteCollection())
                        {
                            // if we just created a root site collection, we need the new guid, not the string we were given
                            url = context.CreatedSiteCollectionUrl;
                        }
                        else
                        {
                            // For an existing site collection, the root web URL is looked up from
                            // the context's site URL.
                            url = SharePointHelper.GetRootWebUrl(this.HttpClientHelper, context.SpItem.GetSiteUrl());
                        }
                        break;
                    case SpScope.Site:
                        // Site-scoped templates target the parent URL recorded by the context.
                        url = context.GetSiteListParentUrl();
                        break;
                    default:
                        throw new ArgumentException($"SpScope of '{spScope}' is not supported.");
                }

                // Tenant level requires SharePointOnline level of handlers, else other levels need the SharePoint level of handlers
                int handlerLevel = spScope == SpScope.Tenant ? 4 : 10;
                context.DiagnosticsAppendLineIndented($"{nameof(this.ExecuteTemplate)}(url='{url}',templateFilePath='{templateFilePath}',defaultHandlersToProcess='{defaultHandlersToProcess}')");
                // The lambda captures url and templateFilePath, so each invocation by RetryHelper
                // applies the same file to the same URL.
                RetryHelper.Execute(() => this.PnpClient.ApplyTemplate(url, templateFilePath, defaultHandlersToProcess), handlerLevel, true);
            }
            catch (Exception ex)
            {
                // The wrapped message repeats ex.Message, so the caller sees the file name and the
                // original error together.
                throw new ProvisioningException($"{MethodBase.GetCurrentMethod().Name}(fileNameMinusExtension:'{fileNameMinusExtension}') failed. {ex.Message}", ex);
            }
        }

        //This is our outbound method for the UI
        public UIMenuResponse ExecuteUIFiltering(UIMenu menuItem, SpItem spItem)
        {
            // Any exception, including one from Load or a filter, becomes an error UIMenuResponse
            // instead of being thrown, and diagnostics are still written in finally.
            UIContext context = null;
            try
            {
                //---FILTER THE MENU TO THE OPTIONS THAT CAN WORK---
                context = new UIContext(_standalone, _standaloneLicenceDirectory, _hostApplicationName, _hostApplicationVersion, this.PnpClient.Version, menuItem, spItem, this.BuiltInFilePathData, this.CustomFilePathData, _licenceDirectory, _diagnosticsDirectory, this.ConfigurationSourceDirectory, ClientContextFactory, HttpClientFactory);
                context.DiagnosticsAppendLine($"Menu Option Type: {menuItem.OptionType}");
                context.DiagnosticsAppendLine($"Menu Scope Type: {SharePointHelper.SpScopeToString(menuItem.SpScope)}");
                context.DiagnosticsAppendLine($"SharePoint Item Url: {spItem.ItemUrl}");
                context.DiagnosticsAppendLine($"SharePoint Item Scope: {SharePointHelper.SpScopeToString(spItem.ItemSpScope)}");
                context.DiagnosticsAddMinorDivider();
                context.DiagnosticsAppendLine($"Menu Title: {menuItem.Title}");
                context.DiagnosticsAppendLine($"Menu Key: {menuItem.Key}");
                // The options are logged here before filtering and again in ExecuteUIContext after
                // it, so the diagnostics show how filtering changed them.
                context.DiagnosticsOutputMenuItemOptions();
                context.Load();

                UIMenu menu = ExecuteUIContext(context);
                // The response carries the filtered menu together with the context's current user,
                // tenant administrator flag and custom solution details.
                var uiMenuResponse = new UIMenuResponse(menu, context.CurrentUser, context.IsTenantAdministrator, context.CustomSolutionDetails);

                //HubSites
                if (context.SpHubSites.Any())
                {
                    // Set only when the context holds at least one hub site; otherwise the
                    // response keeps its default value.
                    uiMenuResponse.SpHubSites = context.SpHubSites;
                }

                //Configuration Zip Files
                if (menu.Options.Any(option => option.IncludeConfigurationZipFiles))
                {
                    // Zip files are fetched only when an option that remains after filtering asks
                    // for them.
                    uiMenuResponse.ConfigurationZipFiles = context.GetConfigurationZipFiles();
                }

                return uiMenuResponse;
            }
            catch (Exception ex)
            {
                return new UIMenuResponse(ex);
            }
            finally
            {
                context?.WriteDiagnosticMessagesToFile(MethodBase.GetCurrentMethod().Name);
            }
        }

        /// <summary>
        /// Each filter works on the options held by context.MenuItem, in the order shown. The same
        /// MenuItem object is then sorted, logged and returned rather than a copy.
        /// </summary>
        private UIMenu ExecuteUIContext(UIContext context)
        {
            context.FilterOptionsBasedOnDisabled();
            context.FilterOptionsBasedOnSiteTemplate();
            context.FilterOptionsBasedOnExcludeSiteTemplate();
            context.FilterOptionsBasedOnRules();
            context.FilterOptionsBasedOnLicences();
            context.FilterOptionsBasedOnMissingPrerequisites();
            context.FilterOptionsBasedOnExistingComponents();
            context.SortOptions();
            context.DiagnosticsAddMinorDivider();
            context.DiagnosticsOutputMenuItemOptions();
            return context.MenuItem;
        }
        /// <summary>
        /// Exports spItem through an ExportContext that receives the export directory and handler
        /// flags. Any failure is rethrown as a ProvisioningException.
        /// </summary>
        public void ExecuteExport(SpItem spItem, int handlersToProcess)
        {
            ExportContext context = null;
            // Stays false when the constructor or Load throws. In that case the host, PnP and
            // SharePoint version details are added to the exception message.
            var confirmedContextLoad = false;
            try
            {
                context = new ExportContext(_standalone, _standaloneLicenceDirectory, _hostApplicationName, _hostApplicationVersion, this.PnpClient.Version, this._exportDirectory, handlersToProcess, spItem, this.BuiltInFilePathData, this.CustomFilePathData, _diagnosticsDirectory, ClientContextFactory, HttpClientFactory);
                context.Load();
                confirmedContextLoad = true;
                context.Execute(this.PnpClient);
            }
            catch (Exception ex)
            {
                var diagnosticMessage = new StringBuilder();

                //add context flattening errors...
                if (!confirmedContextLoad)
                {
                    diagnosticMessage.AppendLine($"Host Application Name: {_hostApplicationName}");
                    diagnosticMessage.AppendLine($"Host Application Version: {_hostApplicationVersion}");
                    diagnosticMessage.AppendLine($"PnP Version: {this.PnpClient.Version}");
                    try
                    {
                        // Kept in its own try so that a failure to read the version becomes one
                        // line of the message instead of replacing the original error.
                        var spVersion = SharePointHelper.GetSharePointVersion(this.CsomHelper, spItem.GetSiteUrl());
                        diagnosticMessage.AppendLine($"SharePoint Version: {SharePointHelper.SpVersionTypeToString(spVersion)}");
                    }
                    catch (Exception versionException)
                    {
                        diagnosticMessage.AppendLine($"Failed to determine SharePoint Version. {versionException.Message}");
                    }
                }

                // The original message always comes last; the new exception does not carry ex as
                // its inner exception.
                diagnosticMessage.AppendLine(ex.Message);
                throw new ProvisioningException(diagnosticMessage.ToString());
            }
            finally
            {
                // context is null only when its constructor threw; otherwise diagnostics are
                // written even if Load failed.
                context?.WriteDiagnosticMessagesToFile(MethodBase.GetCurrentMethod().Name);
            }
        }
    }
}
