using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Threading.Tasks;
using System.Windows.Forms;
using Hangfire;
using Microsoft.Owin.Hosting;
using Microsoft.VisualStudio.Threading;
using RallaVik.DMF.LocalService.Service;
using RallaVik.DMF.LocalService.Sync;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.SharePoint.WebServices.Core;
using Trace = DMFUtilities.Trace;

namespace RallaVik.DMF.LocalService
{
    /// <summary>
    /// The local service's main form: hidden, with the tray icon. It hosts the local WCF services on LocalServiceChannel,
    /// runs the plug-ins (first-run experiences, recurring jobs on Hangfire, push favourites), loads the servers and the
    /// user's caches, and closes everything when the application ends.
    /// </summary>
    public class LocalServiceTray : Form
    {
        private const string BindingNamespace = "http://rallavik.com.au/localservices";
        private const string AadClientId = "00000000-0000-0000-0000-000000000000"; // the product's application id is not in the files
        private const string AadRedirectUri = "https://login.microsoftonline.com/common/oauth2/nativeclient";

        private static List<Server> s_servers;
        private static readonly ConcurrentDictionary<string, ServerBuildType> s_serverBuildTypes = new ConcurrentDictionary<string, ServerBuildType>(StringComparer.OrdinalIgnoreCase);
        private static readonly Lazy<AadProvider> s_aadProvider = new Lazy<AadProvider>(() => new AadProvider(AadClientId, new Uri(AadRedirectUri),
            Path.Combine(DMFUtilities.WindowsUtils.CacheLocation(), "msal.cache"), new JoinableTaskContext().Factory));

        private readonly List<ServiceHost> _hosts = new List<ServiceHost>();
        private BackgroundJobServer _jobServer;
        private IDisposable _dashboard;

        public static string SyncedFavoritesXmlFilePath { get; } = Path.Combine(DMFUtilities.WindowsUtils.StoreLocation(), "SyncedFavorites.xml");

        private static string LegacyFavoritesXmlFilePath { get; } = Path.Combine(DMFUtilities.WindowsUtils.StoreLocation(), "Favourites.xml");

        private static string TreeCacheFilePath => Path.Combine(DMFUtilities.WindowsUtils.CacheLocation(), "TreeCache.xml");

        public static AadProvider AadProvider => s_aadProvider.Value;

        /// <summary>The calls that each host's throttle admits under Mono (net.tcp); each may hold a pool thread.</summary>
        internal static int MaxConcurrentCalls => 16 * Environment.ProcessorCount;

        public NotifyIcon NotifyIcon { get; }

        public bool CachesLoaded { get; private set; }

        public LocalServiceHostedExtensions Extensions { get; } = new LocalServiceHostedExtensions();

        public LocalServiceTray()
        {
            // the _DMF_* strings (DMFLanguageCentre) that the menu and the services' messages read
            RallaVik.DMF.WPFExtensions.DMFApplication.InitialiseStrings();
            ShowInTaskbar = false;
            WindowState = FormWindowState.Minimized;
            Text = Application.ProductName;

            var menu = new ContextMenuStrip();
            menu.Items.Add(DMFUtilities.DMFLanguageCentre._Options(), null, (s, e) => ShowDmfOptions());
            menu.Items.Add("Exit", null, (s, e) => Exit());
            NotifyIcon = new NotifyIcon
            {
                Icon = new System.Drawing.Icon(typeof(LocalServiceTray).Assembly.GetManifestResourceStream("RallaVik.DMF.LocalService.Resources.LocalServiceTray.ico")),
                Text = Application.ProductName,
                ContextMenuStrip = menu,
                Visible = true
            };

            LocalServiceCallbacks.SetIsLocalServiceProcess(LocalDMFService.Current.GetUserOptions, GetServers, GetServerBuildType);
            // the user's Windows sign-in for the SharePoint web services (ServiceAuthenticator asks this provider first)
            CredentialProviders.RegisterCredentialPromptProvider(PromptTypes.WindowsPrompt, new CredentialPrompt());
            Application.ApplicationExit += (s, e) => Stop();
            OpenHosts();
            StartJobs();
            _ = Task.Run(StartAsync);
        }

        protected override void SetVisibleCore(bool value)
        {
            // The form only carries the tray icon and never shows.
            base.SetVisibleCore(false);
        }

        #region Hosts

        /// <summary>One host per service, one endpoint per contract; the contracts of one address share its binding.</summary>
        private void OpenHosts()
        {
            Open(LocalDMFService.Current, ("PipeDMFCache", new[] { typeof(ILocalDMFService), typeof(ILocalDMFServiceNoCallBack) }),
                ("PipeDMFRegistry", new[] { typeof(IRegistryServices), typeof(IRegistryServicesNoCallBack) }));
            Open(DMFService.Current, ("PipeDMFServiceProxy", new[] { typeof(IDMFService) }), ("PipeDMFWebServiceProxy", new[] { typeof(IDMFWebService) }));
            Open(DMFServiceAsync.Current, ("PipeDMFServiceAsyncProxy", new[] { typeof(IDMFServiceAsync), typeof(IDMFServiceAsyncCallbacks) }));
            Open(PEFService.Current, ("PEFServiceProxy", new[] { typeof(IPEFService) }));
            Open(TraceService.Current, ("PipeDMFTraceProxy", new[] { typeof(ITraceService) }));
            Open(Service.ListsService.Current, ("PipeListServiceProxy", new[] { typeof(IListsService) }));
            Open(Service.VersionsService.Current, ("PipeVersionServiceProxy", new[] { typeof(IVersionsService) }));
            Open(UDNService.Current, ("UDN", new[] { typeof(IUDNService) }));
            Open(Service.SearchService.Current, ("PipeSearchServiceProxy", new[] { typeof(ISearchService) }));
            Open(EdlsService.Current, ("Edls", new[] { typeof(IEdlsService) }));
            Open(TelemetryService.Current, ("PipeDMFTelemetryProxy", new[] { typeof(ITelemetryService) }));
        }

        /// <summary>
        /// A contract that cannot be described here is left out with a trace and the others still open (under Mono the
        /// contracts that carry the WPF tree view-models load only through the run-time WPF stand-ins in bin/monogac).
        /// </summary>
        private void Open(object service, params (string Name, Type[] Contracts)[] endpoints)
        {
            ServiceHost host;
            try
            {
                host = new ServiceHost(service);
            }
            catch (Exception ex)
            {
                Trace.WriteError($"Could not host {service.GetType().Name}: {ex}");
                return;
            }

            foreach (var (name, contracts) in endpoints)
            {
                var binding = LocalServiceChannel.CreateBinding(BindingNamespace);
                foreach (var contract in contracts)
                {
                    try
                    {
                        var endpoint = host.AddServiceEndpoint(contract, binding, LocalServiceChannel.GetAddress(name));
                        foreach (var operation in endpoint.Contract.Operations)
                        {
                            var serializer = operation.Behaviors.Find<System.ServiceModel.Description.DataContractSerializerOperationBehavior>();
                            if (serializer != null)
                                serializer.MaxItemsInObjectGraph = int.MaxValue;
                        }
                        LocalServiceChannel.SupportTaskOperations(endpoint);
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteError($"{contract.Name} not hosted at {name}: {ex.Message}");
                    }
                }
            }

            try
            {
                if (host.Description.Endpoints.Count == 0)
                    return;
                // every client (explorer, add-ins, ...) holds sessions for its life: under Mono (whose default is ten sessions)
                // the throttle of .NET 4 on Windows
                if (LocalServiceChannel.UseTcp)
                    host.Description.Behaviors.Add(new System.ServiceModel.Description.ServiceThrottlingBehavior
                    {
                        MaxConcurrentSessions = 100 * Environment.ProcessorCount, MaxConcurrentCalls = MaxConcurrentCalls,
                        MaxConcurrentInstances = 116 * Environment.ProcessorCount
                    });
                host.Open();
                _hosts.Add(host);
                // under Mono each net.tcp listener holds a pool thread blocked in its accept (named pipes hold none)
                if (LocalServiceChannel.UseTcp)
                    RaiseThreadPoolMinimum(host.ChannelDispatchers.Count);
            }
            catch (Exception ex)
            {
                Trace.WriteError($"Could not host {service.GetType().Name}: {ex}");
            }
        }

        internal static void RaiseThreadPoolMinimum(int blockedThreads)
        {
            System.Threading.ThreadPool.GetMinThreads(out int worker, out int io);
            System.Threading.ThreadPool.SetMinThreads(worker + blockedThreads, io + blockedThreads);
        }

        #endregion

        #region Start

        /// <summary>Hangfire with in-memory storage; the dashboard only when EnableJobDashboard is set.</summary>
        private void StartJobs()
        {
            try
            {
                GlobalConfiguration.Configuration.UseInMemoryStorage();
                _jobServer = new BackgroundJobServer();
                if (Properties.Settings.Default.EnableJobDashboard)
                {
                    _dashboard = WebApp.Start<OwinStartup>(Properties.Settings.Default.JobDashboardUrl);
                    Trace.WriteInformation("Job dashboard at " + Properties.Settings.Default.JobDashboardUrl);
                }
            }
            catch (Exception ex)
            {
                Trace.WriteError($"Could not start the job server: {ex}");
            }
        }

        private async Task StartAsync()
        {
            try
            {
                await LoadServersAndStoreDataAsync();
                await ConfigurationData.ConfigurationDataManager.RefreshAsync();
                ExtensibilityUtility.SatisfyImportsOnce(Extensions);

                foreach (var experience in Extensions.FirstRunExperiences)
                {
                    try
                    {
                        await new FirstRunExtension(experience).RunAsync();
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteError($"First run experience {experience.GetType().FullName} failed: {ex}");
                    }
                }

                foreach (var job in Extensions.RecurringJobs)
                {
                    try
                    {
                        Jobs.RecurringJobManager.AddOrUpdate(job);
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteError($"Recurring job {job.GetType().FullName} not scheduled: {ex}");
                    }
                }

                LoadPushFavorites();
                LocalDMFService.Current.NotifyServiceReady();
                NotifyIcon.ShowBalloonTip(5000, Application.ProductName, DMFUtilities.DMFLanguageCentre._LoadFavouritesAndRecentFilesStatus(), ToolTipIcon.Info);
            }
            catch (Exception ex)
            {
                Trace.WriteError($"Local service start: {ex}");
            }
        }

        /// <summary>The groups of the favourites providers go under the root favourites group (replacing earlier pushed ones).</summary>
        private void LoadPushFavorites()
        {
            var pushed = new List<FavouriteGroupVM>();
            foreach (var provider in Extensions.FavoritesProviders)
                TryProvider(provider, () => PushFavoriteUtility.AddFavorites(provider.GetFavorites(), pushed));
            foreach (var provider in Extensions.RefreshableFavoritesProviders)
                TryProvider(provider, () => PushFavoriteUtility.AddFavorites(provider.GetFavorites(false), pushed));
            if (!pushed.Any())
                return;

            var root = LocalDMFService.Current.GetFavorites().Children.OfType<FavouriteGroupVM>().FirstOrDefault(g => g.IsRootNode);
            if (root == null)
            {
                Trace.WriteWarning("No favourites root group for the pushed favourites.");
                return;
            }
            PushFavoriteUtility.ProcessPushFavoritesIncremental(root, pushed);
            LocalDMFService.Current.OnPublishFavouriteUpdates();
        }

        private static void TryProvider(object provider, Action action)
        {
            try
            {
                action();
            }
            catch (Exception ex)
            {
                Trace.WriteError($"Favorites provider {provider.GetType().FullName}: {ex}");
            }
        }

        public async Task LoadServersAndStoreDataAsync()
        {
            ReloadServers();
            await LoadStoreDataAsync();
        }

        /// <summary>The user's recents, favourites, quick access toolbar, last search and tree from their files.</summary>
        public async Task LoadStoreDataAsync()
        {
            CachesLoaded = false;
            var service = LocalDMFService.Current;
            service.GetRecents();
            service.GetQat();
            service.GetLastSearch();
            LoadLegacyFavoritesCache(null);
            await LoadSynchronizedFavoritesCacheAsync();
            GetCachedTree();
            CachesLoaded = true;
        }

        public async Task LoadSynchronizedFavoritesCacheAsync()
        {
            FavouriteRootVM favourites = null;
            try
            {
                favourites = await FavoriteSyncManager.GetSynchronizedFavoritesAsync();
            }
            catch (Exception ex)
            {
                Trace.WriteError($"Synchronized favorites: {ex}");
            }

            favourites = favourites ?? LocalDMFService.LoadFile<FavouriteRootVM>(SyncedFavoritesXmlFilePath);
            // Kept without expiry: the tree is updated in place and holds the pushed favourites.
            if (favourites != null)
                LocalServiceCache.Default.Set(LocalServiceCache.SyncedFavorites, favourites, new System.Runtime.Caching.CacheItemPolicy());
        }

        /// <summary>The favourites of the older, unsynchronized file (key "Favourites"); a given tree replaces them.</summary>
        public void LoadLegacyFavoritesCache(FavouriteRootVM favourites)
        {
            favourites = favourites ?? LocalDMFService.LoadFile<FavouriteRootVM>(LegacyFavoritesXmlFilePath);
            if (favourites != null)
                LocalServiceCache.Default.Set("Favourites", favourites);
            else
                LocalServiceCache.Default.Remove("Favourites");
        }

        #endregion

        #region Servers and tree

        public static List<Server> GetServers() => s_servers ?? ReloadServers();

        internal static List<Server> ReloadServers()
        {
            try
            {
                s_servers = ServersRegistry.getServers();
            }
            catch (Exception ex)
            {
                Trace.WriteError($"Could not read the servers: {ex}");
                s_servers = s_servers ?? new List<Server>();
            }
            s_serverBuildTypes.Clear();
            return s_servers;
        }

        /// <summary>The build family of the server holding the url, from the server's settings (None when unknown).</summary>
        public static ServerBuildType GetServerBuildType(string url)
        {
            var server = ServiceUtils.GetServerFromUrl(url);
            if (server?.path == null)
                return ServerBuildType.None;

            return s_serverBuildTypes.GetOrAdd(server.path.ToString(), _ =>
                server.Is365 == true || server.IsLiteServer ? ServerBuildType.SPOnline
                : server.isServer2010 == true || server.isFoundation2010 == true ? ServerBuildType.SP2010
                : server.isMOSS == true ? ServerBuildType.SP2007
                : ServerBuildType.None);
        }

        public static ServersVM GetCachedTree()
        {
            if (LocalServiceCache.Default.TryGetValue("Tree", out ServersVM tree) && tree != null)
                return tree;
            tree = LoadTree() ?? new ServersVM(false) { WebApps = new System.Collections.ObjectModel.ObservableCollection<WebAppVM>() };
            return LocalServiceCache.Default.Set("Tree", tree);
        }

        private static ServersVM LoadTree()
        {
            try
            {
                return File.Exists(TreeCacheFilePath) ? (ServersVM)DMFUtilities.Serializer.DataContractDeSerialize(File.ReadAllText(TreeCacheFilePath), typeof(ServersVM)) : null;
            }
            catch (Exception ex)
            {
                Trace.WriteError($"Could not read the tree cache: {ex}");
                return null;
            }
        }

        public static void SaveTreeFromMemoryCacheToFile()
        {
            if (LocalServiceCache.Default.TryGetValue("Tree", out ServersVM tree) && tree != null)
                File.WriteAllText(TreeCacheFilePath, tree.SerializeForDiskSave());
        }

        #endregion

        /// <summary>The user options are the settings console's (DMFSettingsConsole.exe beside the service).</summary>
        public static void ShowDmfOptions()
        {
            var console = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "DMFSettingsConsole.exe");
            try
            {
                Process.Start(console);
            }
            catch (Exception ex)
            {
                Trace.WriteError($"Could not start {console}: {ex}");
            }
        }

        public void Exit()
        {
            Application.Exit();
        }

        /// <summary>When the application ends (Exit or the session ends): caches to their files, hosts, jobs and icon closed.</summary>
        private void Stop()
        {
            LocalDMFService.Current.PersistCachesAsync().Wait(TimeSpan.FromSeconds(10));
            foreach (var host in _hosts)
            {
                try
                {
                    host.Close(TimeSpan.FromSeconds(2));
                }
                catch (Exception)
                {
                    host.Abort();
                }
            }
            _dashboard?.Dispose();
            _jobServer?.Dispose();
            NotifyIcon.Visible = false;
            NotifyIcon.Dispose();
        }
    }
}
