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
        public const int BasePort = 52000;
        private const string BindingNamespace = "http://rallavik.com.au/localservices";
        public readonly string DashboardUrl;
        private readonly string _pidFile;

        public LocalServiceFixture()
        {
            if (Path.DirectorySeparatorChar == '\\') return; // the stand-in shell is a Unix script
            string install = ProgramRunner.NewFolder(), shell = ProgramRunner.NewFolder(), home = ProgramRunner.NewFolder();
            foreach (var file in Directory.GetFiles(ProgramRunner.OutputFolder))
                File.Copy(file, Path.Combine(install, Path.GetFileName(file)));

            DashboardUrl = "http://localhost:" + FreePort() + "/";
            File.WriteAllText(Path.Combine(install, "RallaVik.DMF.LocalService.exe.config"),
                "<?xml version=\"1.0\"?><configuration><configSections><sectionGroup name=\"applicationSettings\" type=\"System.Configuration.ApplicationSettingsGroup, System\">" +
                "<section name=\"RallaVik.DMF.LocalService.Properties.Settings\" type=\"System.Configuration.ClientSettingsSection, System\" /></sectionGroup></configSections>" +
                "<applicationSettings><RallaVik.DMF.LocalService.Properties.Settings>" +
                "<setting name=\"EnableJobDashboard\" serializeAs=\"String\"><value>True</value></setting>" +
                "<setting name=\"JobDashboardUrl\" serializeAs=\"String\"><value>" + DashboardUrl + "</value></setting>" +
                "</RallaVik.DMF.LocalService.Properties.Settings></applicationSettings></configuration>");

            _pidFile = Path.Combine(shell, "service.pid");
            File.WriteAllText(Path.Combine(shell, "explorer.exe"), "#!/bin/sh\necho $$ > '" + _pidFile + "'\nexec mono \"$1\"\n");
            Process.Start("chmod", "+x \"" + Path.Combine(shell, "explorer.exe") + "\"").WaitForExit();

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

        /// <summary>Waits until the registry endpoint answers CheckReady (Mono and the tray take some seconds to start).</summary>
        public IRegistryServicesNoCallBack Registry()
        {
            for (int i = 0; ; i++)
            {
                var registry = Channel<IRegistryServicesNoCallBack>("PipeDMFRegistry");
                try
                {
                    if (registry.CheckReady()) return registry;
                }
                catch (CommunicationException) when (i < 120)
                {
                }
                catch (TimeoutException) when (i < 120)
                {
                }
                ((ICommunicationObject)registry).Abort();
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
            if (_pidFile != null && File.Exists(_pidFile) && int.TryParse(File.ReadAllText(_pidFile).Trim(), out int pid))
            {
                try { Process.GetProcessById(pid).Kill(); } catch (ArgumentException) { } catch (InvalidOperationException) { }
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

            var server = new Server { Title = "Test farm", path = new Uri("https://farm.example/"), timeout = 15000, webServicePath = "_vti_bin", ServerType = ServerType.DefaultType() };
            await registry.SaveServersAsync(new List<Server> { server });

            var servers = registry.GetServers();
            Assert.Contains(servers, s => s.Title == "Test farm" && s.path == new Uri("https://farm.example/"));
        }

        [Fact]
        public async Task AnEvaluationLicenceIsRefused()
        {
            if (!Unix) return;
            _service.Registry();
            var service = _service.Channel<IDMFServiceAsync>("PipeDMFServiceAsyncProxy");

            Assert.False(await service.DoesValidEvaluationLicenseExistAsync());
            await Assert.ThrowsAnyAsync<FaultException>(() => service.RequestNewEvaluationLicenseAsync(new EvaluationUser()));
            await Assert.ThrowsAnyAsync<FaultException>(() => service.GetSpoLicenceAsync(Guid.NewGuid(), "user@farm.example"));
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
    }
}
