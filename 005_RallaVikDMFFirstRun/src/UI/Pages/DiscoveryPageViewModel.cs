/*
 * Wires the page's discovery control to the first-run model, then finishes setup once the control
 * reports completion. On completion it checks for the sample library, copies the token cache for
 * each discovered site, saves the discovered sites as server entries, and navigates onward.
 * InitPageCommand must run first: it gives the model the control's DiscoveryInfo and sets
 * OnAfterServerDiscovery as the control's completion callback. Every later step reads
 * DiscoveryInfo from the model, and any exception during completion leads to the error page.
 */
using RallaVik.DMF.Extensibility.ServerDiscovery;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace RallaVik.DMF.FirstRun.UI.Pages
{
    public class DiscoveryPageViewModel : PageModel
    {
        private RelayCommand _initPageCommand;

        public DiscoveryPageViewModel(ExperienceViewModel experience)
          : base(experience)
        {
        }

        public ICommand InitPageCommand
        {
            get
            {
                return this._initPageCommand ?? (this._initPageCommand = new RelayCommand(x =>
                {
                    // The command parameter is expected to be the page itself. With any other
                    // value the control is not wired, but the page view is still tracked.
                    if (x is DiscoveryPage discoveryPage)
                    {
                        this.Experience.Model.DiscoveryInfo = discoveryPage.ServerDiscovery.DiscoveryInfo;
                        // When discovery completes, the control calls back into
                        // OnAfterServerDiscovery, which depends on the DiscoveryInfo assigned just
                        // above.
                        discoveryPage.ServerDiscovery.CompleteAction = OnAfterServerDiscovery;
                        discoveryPage.ServerDiscovery.WelcomeFooterText = "Sign in to Microsoft 365 to automatically add SharePoint Online and OneDrive servers. If you have an on-premises SharePoint server select that option and enter the URL.";
                    }
                    Telemetry.Track(this.Experience, () => RallaVik.DMF.FirstRun.Experience.Telemetry.TrackPageView("DiscoveryPage"));
                }));
            }
        }

        private async Task OnAfterServerDiscovery()
        {
            try
            {
                // The sample-library lookup runs only when a personal site host was discovered;
                // otherwise SampleContentExists keeps its current value.
                if (this.Experience.Model.DiscoveryInfo.MySiteHostUri != null)
                {
                    ServiceOperations serviceOperations = new ServiceOperations(this.Experience.Model.DiscoveryInfo);
                    ExperienceModel model = this.Experience.Model;
                    bool result = await serviceOperations.LibraryExistsAsync(this.Experience.Model.DiscoveryInfo.PersonalUri, "RallaVik Sample Library");
                    model.SampleContentExists = result;
                }

                // Token caches are copied before the servers are saved. A null URI or a missing
                // cache file makes the copy a no-op.
                ProvisionTokenCache(this.Experience.Model.DiscoveryInfo.RootSiteUri);
                ProvisionTokenCache(this.Experience.Model.DiscoveryInfo.PersonalUri);

                await AddServersAsync();

                // CanProvisionSampleContent is read after SampleContentExists may have been
                // updated above.
                if (this.Experience.Model.CanProvisionSampleContent)
                    this.Experience.NavigationService.Navigate(new SampleContentPage(this.Experience));
                else
                    this.Experience.NavigationService.Navigate(new LaunchPage(this.Experience));
            }
            catch (Exception ex)
            {
                // Failures from the lookup, the file copies, the save or the navigation all end
                // here and send the user to the error page.
                this.NavigateToErrorPage(ex);
            }
        }

        private void ProvisionTokenCache(Uri path)
        {
            if (path == null || !File.Exists(this.Experience.Model.DiscoveryInfo.TokenCacheFilePath))
                return;
            string createdFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "RallaVik DMF", "Cache", "TokenCache");
            Directory.CreateDirectory(createdFolder);
            // Characters that are invalid in file names split the authority and are rejoined with
            // underscores. For example, an authority of "host:8443" yields "host_8443_MSAL.bin".
            string fileName = string.Join("_", path.Authority.Split(Path.GetInvalidFileNameChars())) + "_MSAL.bin";
            // Overwriting is allowed, so a repeated run, or two URIs with the same authority,
            // simply replaces the earlier copy.
            File.Copy(this.Experience.Model.DiscoveryInfo.TokenCacheFilePath, Path.Combine(createdFolder, fileName), true);
        }

        /// <summary>
        /// Collects up to two server entries, one for the root site and one for the personal site
        /// host, and saves them in a single call. No client is created when neither URI was
        /// discovered.
        /// </summary>
        private async Task AddServersAsync()
        {
            List<ServiceTypes.Server> serversToAdd = new();
            if (this.Experience.Model.DiscoveryInfo.RootSiteUri != null)
            {
                ServiceTypes.Server rootSiteServer = this.Experience.Model.DiscoveryInfo.TenantType == TenantType.SharePointOnline ? CreateServer(this.Experience.Model, "SharePoint Online - " + this.Experience.Model.DiscoveryInfo.OrganizationDisplayName, this.Experience.Model.DiscoveryInfo.RootSiteUri) : CreateServer(this.Experience.Model, "SharePoint - " + this.Experience.Model.DiscoveryInfo.RootSiteUri.GetComponents(UriComponents.Host, UriFormat.SafeUnescaped), this.Experience.Model.DiscoveryInfo.RootSiteUri);
                serversToAdd.Add(rootSiteServer);
            }
            if (this.Experience.Model.DiscoveryInfo.MySiteHostUri != null)
            {
                ServiceTypes.Server oneDriveServer = CreateServer(this.Experience.Model, "OneDrive - " + this.Experience.Model.DiscoveryInfo.OrganizationDisplayName, this.Experience.Model.DiscoveryInfo.MySiteHostUri);
                serversToAdd.Add(oneDriveServer);
            }
            if (serversToAdd.Any<ServiceTypes.Server>())
            {
                // The client is disposed whether the save finishes or throws. A save failure
                // propagates to the catch in OnAfterServerDiscovery.
                using (var factory = ServiceFactory.CreateRegistryServicesNoCallBackClient())
                    await factory.CreateChannel().SaveServersAsync(serversToAdd);
            }
        }

        /// <summary>
        /// Only FarmId, Title, path and the tenant-type fields depend on the inputs. Every other
        /// value is a fixed default shared by all entries created here, and the tenant type also
        /// selects ServerType.Id and both Is365 flags.
        /// </summary>
        private static ServiceTypes.Server CreateServer(
          ExperienceModel model,
          string title,
          Uri serverPath)
        {
            return new ServiceTypes.Server()
            {
                FarmId = model.DiscoveryInfo.TenantId,
                Is365 = new bool?(model.DiscoveryInfo.TenantType == RallaVik.DMF.Extensibility.ServerDiscovery.TenantType.SharePointOnline),
                IsLite = new bool?(true),
                Title = title,
                dirty = true,
                isNew = true,
                path = serverPath,
                search = true,
                timeout = 15000,
                IsFullServer = new bool?(false),
                EnablePrivateGroups = true,
                SubscriptionsServerRelativePath = string.Empty,
                BrowseResultSource = "8413cd39-2156-4e00-b54d-11efd9abdb89",
                authenticationMethod = string.Empty,
                mattersProvider = string.Empty,
                MattersServerRelativePath = string.Empty,
                SupportsCompliance = new bool?(false),
                webServicePath = "_vti_bin/LorneLorServiceMOSS.asmx",
                Subscriptions = false,
                EnableTracking = false,
                AssignPredictiveEmailFilingTags = false,
                ServerType = new ServiceTypes.ServerType()
                {
                    Id = model.DiscoveryInfo.TenantType == RallaVik.DMF.Extensibility.ServerDiscovery.TenantType.SharePointOnline ? 5 : 6,
                    Is365 = model.DiscoveryInfo.TenantType == RallaVik.DMF.Extensibility.ServerDiscovery.TenantType.SharePointOnline,
                    IsLite = true,
                    defaultServicePath = "LiteServer"
                }
            };
        }
    }
}
