using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;
using RallaVik.DMF.Extensibility.Jobs;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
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
        private readonly string _install;

        public LocalServiceFixture()
        {
            if (Path.DirectorySeparatorChar == '\\') return; // the stand-in shell is a Unix script
            string install = ProgramRunner.NewFolder(), home = ProgramRunner.NewFolder();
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
            shell = Path.Combine(shell, "stubs", "WindowsShell");
            var result = ProgramRunner.Run(Path.Combine(install, "LocalServiceLauncher.exe"), "", new Dictionary<string, string>
            {
                ["WINDIR"] = shell,
                ["HOME"] = home,
                ["DMF_LOCALSERVICE_PORT"] = BasePort.ToString(),
            });
            Assert.Equal(0, result.ExitCode);
        }

        /// <summary>A channel to one of the service's endpoints, on the fixture's ports.</summary>
        public T Channel<T>(string name)
        {
            var address = new UriBuilder(LocalServiceChannel.GetAddress(name));
            address.Port += BasePort - LocalServiceChannel.TcpBasePort;
            var factory = new ChannelFactory<T>(LocalServiceChannel.CreateBinding(BindingNamespace), address.Uri.ToString());
            LocalServiceChannel.SupportTaskOperations(factory.Endpoint);
            return factory.CreateChannel();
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
                catch (Exception e) when ((e is CommunicationException || e is TimeoutException || e is SocketException) && i < 120)
                {
                }
                ((ICommunicationObject)registry)?.Abort();
                Thread.Sleep(500);
            }
        }

        private static int FreePort()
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

    public class LocalServiceTests : IClassFixture<LocalServiceFixture>
    {
        private readonly LocalServiceFixture _service;

        public LocalServiceTests(LocalServiceFixture service) => _service = service;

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

        public class YearlyTestJob : IRecurringJob
        {
            public string CronScheduleExpression => "0 0 1 1 *";

            public void Execute()
            {
            }
        }
    }
}
