/*
 * Gets access tokens for a SharePoint host and uses them for two SharePoint jobs: checking that a
 * library exists and provisioning sample content. Each public call builds a fresh MSAL public
 * client whose token cache is persisted to the file named by the discovery info. It first tries a
 * silent token for the first cached account and falls back to an interactive prompt owned by the
 * wizard window. The token then opens a PnP Framework client context on a pool thread, since those
 * SharePoint calls block.
 */
namespace RallaVik.DMF.FirstRun
{
    using System;
    using System.Collections.Generic;
    using Microsoft.Identity.Client;
    using Microsoft.Identity.Client.Broker;
    using Microsoft.Identity.Client.Extensions.Msal;
    using Microsoft.SharePoint.Client;
    using System.IO;
    using System.Linq;
    using System.Threading.Tasks;
    using System.Windows;
    using System.Windows.Interop;
    using Extensibility.ServerDiscovery;
    using DMF.FirstRun.UI;

    public class ServiceOperations
    {
        /// <summary>
        /// Supplies TokenCacheFilePath, which locates the persisted token cache shared by every
        /// client this class builds.
        /// </summary>
        private readonly IDiscoveryInfo _discoveryInfo;
        /// <summary>
        /// The common endpoint accepts accounts from any directory, and the out-of-band redirect
        /// URI suits a desktop client with no web redirect.
        /// </summary>
        private const string CommonAuthorityUri = "https://login.microsoftonline.com/common";
        private const string OfficeClientId = "00000000-0000-0000-0000-000000000000";
        private const string RedirectUri = "urn:ietf:wg:oauth:2.0:oob";

        public ServiceOperations(IDiscoveryInfo discoveryInfo)
        {
            _discoveryInfo = discoveryInfo;
        }

        /// <summary>
        /// Builds a new client on every call, so tokens carry over between calls only through the
        /// file cache registered here. The broker is added only when IsElevatedUser is false.
        /// </summary>
        private async Task<Microsoft.Identity.Client.IPublicClientApplication> CreatePublicClientApplicationAsync()
        {
            var publicClientApplicationBuilder = PublicClientApplicationBuilder
                .Create(OfficeClientId)
                .WithAuthority(CommonAuthorityUri)
                .WithRedirectUri(RedirectUri)
                .WithLegacyCacheCompatibility(false);

            // Microsoft's WAM Broker provides SSO via native Windows APIs
            // https://github.com/AzureAD/microsoft-authentication-library-for-dotnet/wiki/Wam
            // https://learn.microsoft.com/en-us/entra/msal/dotnet/acquiring-tokens/desktop-mobile/wam
            if (!IsElevatedUser())
            {
                // NOTE: WAM is disabled if ANY party is elevated
                //       https://github.com/AzureAD/microsoft-authentication-library-for-dotnet/wiki/Known-issues-with-WAM
                publicClientApplicationBuilder = publicClientApplicationBuilder
                    .WithBroker(new BrokerOptions(BrokerOptions.OperatingSystems.Windows));
            }

            var pca = publicClientApplicationBuilder.Build();

            // Cache Token Persistence
            // https://github.com/AzureAD/microsoft-authentication-library-for-dotnet/wiki/Cross-platform-Token-Cache#how-to-configure-the-token-cache
            var cacheProperties = new StorageCreationPropertiesBuilder(Path.GetFileName(_discoveryInfo.TokenCacheFilePath), Path.GetDirectoryName(_discoveryInfo.TokenCacheFilePath));
            // The cache file name and folder are split from one path, e.g. folder\cache.bin gives
            // the name cache.bin in folder. Registering then binds the client's user token cache
            // to that file.
            var storageProperties = cacheProperties.Build();
            var cacheHelper = await MsalCacheHelper.CreateAsync(storageProperties);
            cacheHelper.RegisterCache(pca.UserTokenCache);

            return pca;
        }

        /// <summary>
        /// Returns a token for the scopes. With forceInteractivePrompt it throws
        /// InteractivePromptRequiredException inside its own try, so the forced case lands in the
        /// same interactive branch as a silent failure. Any other exception, including a failed or
        /// cancelled prompt, goes to the caller.
        /// </summary>
        private async Task<Microsoft.Identity.Client.AuthenticationResult> AcquireTokenAsync(IEnumerable<string> scopes, bool forceInteractivePrompt = false)
        {
            var pca = await CreatePublicClientApplicationAsync();
            Microsoft.Identity.Client.AuthenticationResult result;
            try
            {
                if (forceInteractivePrompt)
                {
                    throw new InteractivePromptRequiredException();
                }
                //  For SSO, the silent token acquisition requires a valid account.
                var accounts = await pca.GetAccountsAsync();

                // Uses the first cached account. When there is none, or its token cannot be
                // renewed silently, MSAL throws MsalUiRequiredException and the prompt below runs.
                result = await pca
                    .AcquireTokenSilent(scopes, accounts.FirstOrDefault())
                    .ExecuteAsync();
            }
            catch (Microsoft.Identity.Client.MsalUiRequiredException)
            {
                // The prompt is owned by the wizard window when the current view model has one;
                // otherwise the handle is zero and the prompt has no owner.
                var window = ExperienceViewModel.Current?.ParentWindow;
                var hwd = (window != null)
                    ? (new WindowInteropHelper(window)).Handle
                    : (IntPtr)0;

                result = await pca
                    .AcquireTokenInteractive(scopes)
                    .WithParentActivityOrWindow(hwd)
                    .ExecuteAsync();
            }
            catch (InteractivePromptRequiredException)
            {
                var window = ExperienceViewModel.Current?.ParentWindow;
                var hwd = (window != null)
                    ? (new WindowInteropHelper(window)).Handle
                    : (IntPtr)0;

                result = await pca
                    .AcquireTokenInteractive(scopes)
                    .WithParentActivityOrWindow(hwd)
                    .ExecuteAsync();
            }
            return result;
        }

        public async Task<bool> LibraryExistsAsync(Uri webUri, string libraryTitle)
        {
            string spoAdminUri = webUri.GetComponents(UriComponents.SchemeAndServer, UriFormat.SafeUnescaped);
            var authResult = await AcquireTokenAsync(new[] { $"{spoAdminUri}/.default" });
            return await Task.Run(() =>
            {
                using (var clientContext = new PnP.Framework.AuthenticationManager().GetAccessTokenContext(webUri.ToString(), authResult.AccessToken))
                {
                    return clientContext.Web.ListExists(libraryTitle);
                }
            });
        }

        /// <summary>
        /// Applies the embedded template, then adjusts the library it finds by title. It removes
        /// the Document content type, adds a document set and a folder if missing, and uploads
        /// every file in the embedded zip. Template progress is reported through progress.
        /// </summary>
        public async Task ProvisionSampleContentAsync(Uri webUri, PnP.Framework.Provisioning.ObjectHandlers.ProvisioningProgressDelegate progress)
        {
            var spoAdminUri = webUri.GetComponents(UriComponents.SchemeAndServer, UriFormat.SafeUnescaped);

            var authResult = await AcquireTokenAsync(new[] { $"{spoAdminUri}/.default" });
            await Task.Run(() =>
            {
                using (var clientContext = new PnP.Framework.AuthenticationManager().GetAccessTokenContext(webUri.ToString(), authResult.AccessToken))
                {
                    // The provider loads templates by folder and file name, so the bytes go to a
                    // temp file that is deleted once the template has been applied.
                    using (var file = new TemporaryProvisioningTemplateFile(Properties.Resources.SampleLibraryTemplateXmlV202002))
                    {
                        var provider = new PnP.Framework.Provisioning.Providers.Xml.XMLFileSystemTemplateProvider(Path.GetDirectoryName(file.Path), "");
                        var template = provider.GetTemplate(Path.GetFileName(file.Path));
                        clientContext.Web.ApplyProvisioningTemplate(template, new PnP.Framework.Provisioning.ObjectHandlers.ProvisioningTemplateApplyingInformation()
                        {
                            ProgressDelegate = progress
                        });
                    }
                    // Bail out if the library did not get provisioned
                    var list = clientContext.Web.GetListByTitle("RallaVik Sample Library");
                    // If the template did not produce the list, the remaining steps are skipped
                    // without an error.
                    if (list is null)
                    {
                        return;
                    }

                    // Remove the default Document content type
                    if (list.ContentTypeExistsByName("Document"))
                    {
                        list.RemoveContentTypeByName("Document");
                    }

                    // The existence checks keep a second run from creating the document set or
                    // folder twice.
                    if (!list.RootFolder.FolderExists("Sample Document Set"))
                    {
                        var documentSetContentType = list.GetContentTypeByName("RallaVik Document Set");
                        list.RootFolder.CreateDocumentSet("Sample Document Set", documentSetContentType.Id);
                    }

                    if (!list.RootFolder.FolderExists("Sample Folder"))
                    {
                        list.RootFolder.CreateFolder("Sample Folder");
                    }

                    // Upload each sample file
                    using (var zipStream = new MemoryStream(Properties.Resources.SampleFiles))
                    using (var zip = new System.IO.Compression.ZipArchive(zipStream, System.IO.Compression.ZipArchiveMode.Read))
                    {
                        foreach (var entry in zip.Entries)
                        {
                            // A failed upload is ignored so the remaining entries are still tried;
                            // the caller gets no sign of which files were skipped.
                            try
                            {
                                using (var source = entry.Open())
                                {
                                    using (var memoryTarget = new MemoryStream())
                                    {
                                        source.CopyTo(memoryTarget);
                                        // Copying leaves the position at the end; rewinding lets
                                        // the upload read the whole file from the start.
                                        memoryTarget.Seek(0, SeekOrigin.Begin);
                                        list.RootFolder.UploadFile(entry.Name, memoryTarget);
                                    }
                                }
                            }
                            catch
                            {
                                // Nothing needed
                            }
                        }
                    }
                }
            });
        }

        /// <summary>
        /// Returns the result of NativeMethods.IsUserAnAdmin. CreatePublicClientApplicationAsync
        /// adds the broker only when this is false.
        /// </summary>
        public static bool IsElevatedUser()
        {
            // NOTE: WAM is disabled if ANY party is elevated
            //       https://learn.microsoft.com/en-us/entra/msal/dotnet/acquiring-tokens/desktop-mobile/wam
            //       https://github.com/AzureAD/microsoft-authentication-library-for-dotnet/wiki/Known-issues-with-WAM
            return NativeMethods.IsUserAnAdmin();
        }
    }
}
