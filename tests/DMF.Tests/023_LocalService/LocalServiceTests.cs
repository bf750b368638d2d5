using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;
using RallaVik.DMF.Extensibility.Jobs;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.Models;
using Xunit;

namespace DMF.Tests
{
    /// <summary>
    /// The real local service (RallaVik.DMF.LocalService.exe with LocalServiceTray as its host), started the way the user
    /// starts it: LocalServiceLauncher.exe through the shell, here a stand-in explorer.exe (Unix only) that runs
    /// "mono &lt;program&gt;". The install folder is a copy of the output folder whose exe.config turns the job dashboard on;
    /// HOME (Mono's registry and application data) and the service's ports (DMF_LOCALSERVICE_PORT) are the fixture's own.
    /// The service needs a display (run the tests under xvfb-run).
    /// </summary>
    public sealed class LocalServiceFixture : IDisposable
    {
        /// <summary>
        /// The 1000 ports above those of the other tests' stand-in services (DMF_LOCALSERVICE_PORT when set, else 47000):
        /// the killed service's ports stay in TIME_WAIT for a while, and a stand-in started then cannot take them.
        /// </summary>
        public static readonly int BasePort = LocalServiceChannel.TcpBasePort + 1000;
        private const string BindingNamespace = "http://rallavik.com.au/localservices";
        public readonly string DashboardUrl;
        /// <summary>The SharePoint stand-in (SharePointServer.exe) on a copy of its example data; its port from SHAREPOINT_STANDIN_PORT, else free.</summary>
        public readonly string SharePointUrl;
        /// <summary>The service's HOME (its registry and application data).</summary>
        public readonly string Home;
        /// <summary>The stand-in Windows shell (stubs/WindowsShell), the WINDIR of the service's clients.</summary>
        public readonly string Shell;
        private readonly string _install;
        private readonly Process _sharePoint;
        private readonly List<ICommunicationObject> _channels = new List<ICommunicationObject>();

        public LocalServiceFixture()
        {
            if (Path.DirectorySeparatorChar == '\\') return; // the stand-in shell is a Unix script
            string install = ProgramRunner.NewFolder(), home = Home = ProgramRunner.NewFolder();
            foreach (var file in Directory.GetFiles(ProgramRunner.OutputFolder))
                File.Copy(file, Path.Combine(install, Path.GetFileName(file)));
            _install = install;

            // The output folder's exe.config (its binding redirects are needed) with the job dashboard turned on.
            DashboardUrl = "http://localhost:" + FreePort() + "/";
            string configFile = Path.Combine(install, "RallaVik.DMF.LocalService.exe.config");
            var config = XDocument.Load(configFile);
            config.Root.AddFirst(XElement.Parse(
                "<configSections><sectionGroup name=\"applicationSettings\" type=\"System.Configuration.ApplicationSettingsGroup, System\">" +
                "<section name=\"RallaVik.DMF.LocalService.Properties.Settings\" type=\"System.Configuration.ClientSettingsSection, System\" /></sectionGroup></configSections>"));
            config.Root.Add(XElement.Parse("<applicationSettings><RallaVik.DMF.LocalService.Properties.Settings>" +
                "<setting name=\"EnableJobDashboard\" serializeAs=\"String\"><value>True</value></setting>" +
                "<setting name=\"JobDashboardUrl\" serializeAs=\"String\"><value>" + DashboardUrl + "</value></setting>" +
                "</RallaVik.DMF.LocalService.Properties.Settings></applicationSettings>"));
            config.Save(configFile);

            // The repository's stand-in shell (stubs/WindowsShell above the output folder): starts "mono <program>" detached and returns.
            string shell = ProgramRunner.OutputFolder;
            while (!Directory.Exists(Path.Combine(shell, "stubs", "WindowsShell"))) shell = Path.GetDirectoryName(shell);
            string data = ProgramRunner.NewFolder(), example = Path.Combine(shell, "stubs", "SharePointServer", "example");
            foreach (var file in Directory.GetFiles(example, "*", SearchOption.AllDirectories))
            {
                string target = Path.Combine(data, file.Substring(example.Length + 1));
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                File.Copy(file, target);
            }
            int port = int.TryParse(Environment.GetEnvironmentVariable("SHAREPOINT_STANDIN_PORT"), out int standInPort) ? standInPort : FreePort();
            SharePointUrl = "http://127.0.0.1:" + port;
            _sharePoint = Process.Start(new ProcessStartInfo("mono", $"\"{Path.Combine(install, "SharePointServer.exe")}\" \"{data}\" {port}") { UseShellExecute = false });
            shell = Shell = Path.Combine(shell, "stubs", "WindowsShell");
            var result = ProgramRunner.Run(Path.Combine(install, "LocalServiceLauncher.exe"), "", new Dictionary<string, string>
            {
                ["WINDIR"] = shell,
                ["HOME"] = home,
                ["DMF_LOCALSERVICE_PORT"] = BasePort.ToString(),
                // other host names (a SharePoint Online name for a lite registration) reach the stand-in as through a proxy
                ["http_proxy"] = SharePointUrl, ["no_proxy"] = "127.0.0.1,localhost",
            });
            Assert.Equal(0, result.ExitCode);
        }

        /// <summary>A channel to one of the service's endpoints, on the fixture's ports; with callbacks, a duplex one. The channel is
        /// opened here: where Mono's listener leaves a connection unread, the 10-s open watchdog aborts it and the open ends in an
        /// IOException, and then that channel is aborted and a new one opened from the same factory, three attempts at most.
        /// Only the open is repeated, no call.</summary>
        public T Channel<T>(string name, object callbacks = null)
        {
            var binding = LocalServiceChannel.CreateBinding(BindingNamespace);
            var factory = callbacks == null ? new ChannelFactory<T>(binding, Address(name)) : new DuplexChannelFactory<T>(callbacks, binding, Address(name));
            LocalServiceChannel.SupportTaskOperations(factory.Endpoint);
            for (var attempt = 1; ; attempt++)
            {
                var channel = factory.CreateChannel();
                var communication = (ICommunicationObject)channel;
                lock (_channels) _channels.Add(communication);
                try
                {
                    communication.Open();
                    return channel;
                }
                catch (IOException) when (attempt < 3)
                {
                    communication.Abort();
                }
            }
        }

        /// <summary>Ends the channels opened so far: each holds a session, and Mono's service host serves ten at once.</summary>
        public void CloseChannels()
        {
            lock (_channels)
            {
                _channels.ForEach(c => c.Abort());
                _channels.Clear();
            }
        }

        /// <summary>The address of one of the service's endpoints, on the fixture's ports.</summary>
        public string Address(string name)
        {
            var address = new UriBuilder(LocalServiceChannel.GetAddress(name));
            address.Port += BasePort - LocalServiceChannel.TcpBasePort;
            return address.Uri.ToString();
        }

        /// <summary>A page of the job dashboard (it starts some seconds after the service endpoints).</summary>
        public string DashboardPage(string path)
        {
            for (int i = 0; ; i++)
            {
                try
                {
                    return new WebClient().DownloadString(DashboardUrl + path);
                }
                catch (WebException) when (i < 60)
                {
                    Thread.Sleep(500);
                }
            }
        }

        /// <summary>Waits until the registry endpoint answers CheckReady (Mono and the tray take some seconds to start).</summary>
        public IRegistryServicesNoCallBack Registry()
        {
            for (int i = 0; ; i++)
            {
                IRegistryServicesNoCallBack registry = null;
                try
                {
                    registry = Channel<IRegistryServicesNoCallBack>("PipeDMFRegistry");
                    if (registry.CheckReady()) return registry;
                }
                catch (Exception e) when ((e is CommunicationException || e is TimeoutException || e is SocketException || e is System.IO.IOException) && i < 120)
                {
                }
                ((ICommunicationObject)registry)?.Abort();
                Thread.Sleep(500);
            }
        }

        /// <summary>Registers the SharePoint stand-in as the user's server (type 4, not lite) and waits until it answers.</summary>
        public void RegisterSharePointStandIn()
        {
            var type = ServerType.GetServerType(4);
            Registry().SaveServersAsync(new List<Server>
            {
                new Server { Title = "Stand-in farm", path = new Uri(SharePointUrl + "/"), timeout = 15000, ServerType = type, webServicePath = type.defaultServicePath, isMOSS = true, isServer2010 = true, IsLite = false, Is365 = false, search = true, BrowseResultSource = "" }
            }).Wait();
            for (int i = 0; ; i++)
            {
                try
                {
                    new WebClient().DownloadString(SharePointUrl + "/_layouts/authenticate.aspx");
                    break;
                }
                catch (WebException) when (i < 60)
                {
                    Thread.Sleep(500);
                }
            }
        }

        internal static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        public void Dispose()
        {
            if (_install == null) return;
            try { _sharePoint.Kill(); } catch (InvalidOperationException) { }
            // The shell detached the service: find it by its command line (mono <install>/RallaVik.DMF.LocalService.exe).
            foreach (var dir in Directory.GetDirectories("/proc"))
            {
                string cmdline;
                try { cmdline = File.ReadAllText(Path.Combine(dir, "cmdline")); } catch (IOException) { continue; } catch (UnauthorizedAccessException) { continue; }
                if (cmdline.Contains(Path.Combine(_install, "RallaVik.DMF.LocalService.exe")) && int.TryParse(Path.GetFileName(dir), out int pid))
                {
                    try { Process.GetProcessById(pid).Kill(); } catch (ArgumentException) { } catch (InvalidOperationException) { }
                }
            }
        }
    }

    /// <summary>The test classes of the real local service share one service (its ports are fixed).</summary>
    [CollectionDefinition("Local service")]
    public class LocalServiceCollection : ICollectionFixture<LocalServiceFixture>
    {
    }

    [Collection("Local service")]
    public class LocalServiceTests : IDisposable
    {
        private readonly LocalServiceFixture _service;

        public LocalServiceTests(LocalServiceFixture service) => _service = service;

        public void Dispose() => _service.CloseChannels();

        private static bool Unix => Path.DirectorySeparatorChar == '/';

        [Fact]
        public async Task LauncherStartsTheServiceWhichKeepsTheServersItIsGiven()
        {
            if (!Unix) return;
            var registry = _service.Registry();
            _service.Channel<IDMFServiceAsync>("PipeDMFServiceAsyncProxy").CheckReady();

            var server = new Server { Title = "Test farm", path = new Uri("https://farm.example/"), timeout = 15000, webServicePath = "_vti_bin", ServerType = ServerType.DefaultType(), BrowseResultSource = "8413cd39-2156-4e00-b54d-11efd9abdb89" };
            await registry.SaveServersAsync(new List<Server> { server });

            var servers = registry.GetServers();
            var saved = Assert.Single(servers);
            Assert.Equal("Test farm", saved.Title, ignoreCase: true); // Mono's registry keeps key names in lower case
            Assert.Equal(new Uri("https://farm.example/"), saved.path);
        }

        [Fact]
        public async Task AnEvaluationLicenceIsRefused()
        {
            if (!Unix) return;
            _service.Registry();
            var service = _service.Channel<IDMFServiceAsync>("PipeDMFServiceAsyncProxy");

            Assert.False(await service.DoesValidEvaluationLicenseExistAsync());
            await Assert.ThrowsAnyAsync<FaultException>(() => service.GetSpoLicenceAsync(Guid.NewGuid(), "user@farm.example"));
            await Assert.ThrowsAnyAsync<FaultException>(() => service.RequestNewEvaluationLicenseAsync(new EvaluationUser { Id = Guid.NewGuid(), ProductCode = "DMF", Email = "user@farm.example" }));
        }

        [Fact]
        public async Task AProxyWorksOnAfterAFault()
        {
            if (!Unix) return;
            _service.Registry();
            // As ServiceClient.LocalServiceAsync, the one proxy a program keeps; it starts no launcher while a process of the service's name runs.
            var namesake = Process.GetProcessesByName("RallaVik.DMF.LocalService").Length == 0 ? ProgramRunner.StartLocalServiceNamesake() : null;
            try
            {
                var proxy = new ServiceProxy<IDMFServiceAsync>(_service.Address("PipeDMFServiceAsyncProxy"), p => p.CheckReady());

                await Assert.ThrowsAnyAsync<FaultException>(() => proxy.RunOnChannelAsync(p => p.GetSpoLicenceAsync(Guid.NewGuid(), "user@farm.example")));
                bool? evaluation = null;
                proxy.RunOnChannel(p => evaluation = p.DoesValidEvaluationLicenseExistAsync().Result);
                Assert.False(evaluation);
            }
            finally
            {
                namesake?.Kill(); // the other tests' stand-in services wait for the launcher that its presence keeps away
                namesake?.WaitForExit();
            }
        }

        [Fact]
        public async Task AFavouriteIsAddedAndRemovedUnderTheRootGroupAndTheSubscriberIsTold()
        {
            if (!Unix) return;
            _service.Registry();
            var client = new ClientCallbacks();
            Assert.True(_service.Channel<ILocalDMFService>("PipeDMFCache", client).Subscribe());
            var cache = _service.Channel<ILocalDMFServiceNoCallBack>("PipeDMFCache");
            FavouriteGroupVM Root() => Assert.Single(cache.GetFavorites(false).Children.OfType<FavouriteGroupVM>(), g => g.IsRootNode);
            var group = new FavouriteGroupVM("Projects", false) { ID = Guid.NewGuid() };

            Assert.True(await cache.AddFavoriteItemOrGroupAsync(Root(), group));
            Assert.True(await client.FavoritesUpdated.WaitAsync(30000));
            Assert.Contains(Root().Children, c => c.Name == "Projects");

            Assert.True(await cache.RemoveFavoriteItemOrGroupAsync(Root(), group));
            Assert.True(await client.FavoritesUpdated.WaitAsync(30000));
            Assert.DoesNotContain(Root().Children, c => c.Name == "Projects");
        }

        [Fact]
        public void AnUnsignedFarmLicenceIsRefused()
        {
            if (!Unix) return;
            _service.Registry();
            var cache = _service.Channel<ILocalDMFServiceNoCallBack>("PipeDMFCache");
            const string licence = "<rallavikproductdetails farmid=\"8413cd39-2156-4e00-b54d-11efd9abdb89\"><product code=\"DMF\" name=\"DMF\" expirydate=\"2099-01-01\" /></rallavikproductdetails>";
            string farmUrl = "http://127.0.0.1:" + LocalServiceFixture.FreePort() + "/";

            // A farm whose DMF service answers GetFarmLicence with the licence, unsigned.
            var farm = new HttpListener();
            farm.Prefixes.Add(farmUrl);
            farm.Start();
            _ = Task.Run(() =>
            {
                while (farm.IsListening)
                {
                    HttpListenerContext context;
                    try { context = farm.GetContext(); } catch (HttpListenerException) { return; } catch (ObjectDisposedException) { return; }
                    var call = XDocument.Load(context.Request.InputStream).Root.Elements().Last().Elements().First();
                    var body = Encoding.UTF8.GetBytes("<soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>" +
                        new XElement(call.Name + "Response", new XElement(call.Name.Namespace + (call.Name.LocalName + "Result"), XElement.Parse(licence))) + "</soap:Body></soap:Envelope>");
                    context.Response.ContentType = "text/xml; charset=utf-8";
                    context.Response.OutputStream.Write(body, 0, body.Length);
                    context.Response.Close();
                }
            });
            try
            {
                Assert.Null(cache.GetRallaVikLicence(new List<string> { "DMF" }, farmUrl, true, false));
            }
            finally
            {
                farm.Close();
            }

            // The same licence kept in the licence folder.
            File.WriteAllText(Path.Combine(_service.Home, ".config", "RallaVik DMF", "Licence", "FARMLICENCE_DMF_127.0.0.1"), licence);
            Assert.Null(cache.GetRallaVikLicence(new List<string> { "DMF" }, farmUrl, false, false));
        }

        [Fact]
        public void TheJobDashboardAnswersWhenItIsTurnedOn()
        {
            if (!Unix) return;
            _service.Registry();
            string page = null;
            for (int i = 0; page == null; i++)
            {
                try
                {
                    page = new WebClient().DownloadString(_service.DashboardUrl + "hangfire");
                }
                catch (WebException) when (i < 60)
                {
                    Thread.Sleep(500);
                }
            }
            Assert.Contains("Hangfire", page);
        }

        [Fact]
        public void ARecurringJobIsAddedAndRemoved()
        {
            if (!Unix) return;
            _service.Registry();
            var service = _service.Channel<ILocalDMFServiceNoCallBack>("PipeDMFCache");
            string jobId = service.AddRecurringJob(new RecurringJobInfo { AssemblyLocation = typeof(YearlyTestJob).Assembly.Location, TypeFullName = typeof(YearlyTestJob).FullName });
            Assert.Equal(typeof(YearlyTestJob).FullName, jobId);
            Assert.Contains(jobId, _service.DashboardPage("hangfire/recurring"));

            service.RemoveRecurringJob(jobId);
            Assert.DoesNotContain(jobId, _service.DashboardPage("hangfire/recurring"));
        }

        [Fact]
        public async Task ALocalConfigurationFolderIsKeptWhenTheCentralLocationCannotBeRead()
        {
            if (!Unix) return;
            var registry = _service.Registry();
            var options = registry.GetUserOptions();
            options.CentralConfigurationLocation.Value = "http://127.0.0.1:" + LocalServiceFixture.FreePort() + "/sites/team/Configuration";
            registry.SaveUserOptions(options);
            // The service's roaming AppData root as it spells it (MONO_IOMAP maps its backslashes).
            string downloadLocation = Path.Combine(_service.Home, ".config") + "\\RallaVik DMF\\Central";
            string local = Path.Combine(_service.Home, ".config", "RallaVik DMF", "Central", "Config");
            Directory.CreateDirectory(local);
            File.WriteAllText(Path.Combine(local, "Settings.xml"), "<settings/>");
            try
            {
                await _service.Channel<IDMFServiceAsync>("PipeDMFServiceAsyncProxy").DownloadFileFromCentralConfigurationLocationAsync("Config", downloadLocation);
            }
            finally
            {
                options.CentralConfigurationLocation.Value = "";
                registry.SaveUserOptions(options);
            }

            Assert.Equal("<settings/>", File.ReadAllText(Path.Combine(local, "Settings.xml")));
        }

        /// <summary>A client window's callbacks as far as new recent files and favourites go.</summary>
        [CallbackBehavior(ConcurrencyMode = ConcurrencyMode.Multiple, UseSynchronizationContext = false)]
        public class ClientCallbacks : IMessageCallbacks
        {
            public readonly TaskCompletionSource<List<RecentFileItem>> Added = new TaskCompletionSource<List<RecentFileItem>>();
            public readonly SemaphoreSlim FavoritesUpdated = new SemaphoreSlim(0);
            /// <summary>A recent file opened again: its taskbar entry is deleted and published anew.</summary>
            public readonly TaskCompletionSource<RecentFileItem> Reopened = new TaskCompletionSource<RecentFileItem>();
            public void PublishNewRecentFiles(List<RecentFileItem> newRecentFiles) => Added.TrySetResult(newRecentFiles);
            public void UpdatedItems(IDMFItemsCollection item, string filterHash, List<string> changedIds, ItemFilter filter) { }
            public void UpdatedLiteItems(IDMFItemsCollection item, string filterHash, List<string> changedIds, ItemFilter filter) { }
            public void UpdatedRecycleBinItems(IDMFItemsCollection item, string filterHash, List<string> changedIds, ItemFilter filter) { }
            public void PublishFavoriteUpdates() => FavoritesUpdated.Release();
            public void PublishNewRecentSearch(SearchVM newRecentSearchVM, DateTime lastAccessed) { }
            public void PublishNewRecentFileTaskbar(RecentFileItem newRecentFile, int index = 0) { }
            public void PublishNewRecentLocation(TreeItemVM recentLocation) { }
            public void PublishDeleteRecentSearch(SearchVM recentSearchVM) { }
            public void PublishSearchUpdated(SearchVM recentSearchVM) { }
            public void PublishFavourites(FavouriteRootVM favourites, bool forceSave) { }
            public void PublishDeleteRecentFile(RecentFileItem recentFile) { }
            public void PublishDeleteRecentFileTaskbar(RecentFileItem recentFile) => Reopened.TrySetResult(recentFile);
            public void PublishDeleteRecentLocation(TreeItemVM recentLocation) { }
            public void PublishQatUpdated(string state, Guid instanceId) { }
            public void PublishServiceReady() { }
            public void PublishLicenceChanged(RallaVikLicence licence) { }
            public void AuthPrompt(IntPtr promptHandle) { }
            public void AuthPromptComplete() { }
            public void ProcessExecuteCommand(RemoteCommand command) { }
            public void PublishConfigurationDataUpdated(string fileOrFolderPath) { }
        }

        public class YearlyTestJob : IRecurringJob
        {
            public string CronScheduleExpression => "0 0 1 1 *";

            public void Execute()
            {
            }
        }
    }
}
