using System;
using System.Diagnostics;
using System.IO;
using System.ServiceModel;
using System.Threading;
using System.Threading.Tasks;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceProxy.Utilities;
using RallaVik.DMF.ServiceTypes.ServiceContracts;

namespace DMF.Tests
{
    /// <summary>IDMFServiceAsync as far as its ready check goes (same contract name and namespace on the wire).</summary>
    [ServiceContract(Name = "IDMFServiceAsync", Namespace = "http://rallavik.com.au/localservices")]
    public interface IServiceAsyncReady
    {
        [OperationContract]
        void CheckReady();
    }

    /// <summary>
    /// The local service as the real launcher starts it (Unix only): WINDIR points the launcher at a stand-in shell that
    /// records the path it is given and runs a process named RallaVik.DMF.LocalService (a copy of sh that ends with the tests).
    /// Once the shell has run, the endpoints open on LocalServiceChannel's addresses; they close with the fixture.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public sealed class LocalServiceStandIn : ITraceService, IRegistryServices, IServiceAsyncReady, IDisposable
    {
        public readonly string ShellReceived;
        public readonly TaskCompletionSource<IRegistryCallbacks> Subscriber = new TaskCompletionSource<IRegistryCallbacks>();
        public string LastTrace;
        private readonly string _windir = Environment.GetEnvironmentVariable("WINDIR");
        private readonly string _createdService, _createdLauncher;
        private ServiceHost _host;

        public LocalServiceStandIn()
        {
            string dir = ProgramRunner.NewFolder();
            ShellReceived = Path.Combine(dir, "received.txt");
            File.Copy("/bin/sh", Path.Combine(dir, "RallaVik.DMF.LocalService"));
            File.WriteAllText(Path.Combine(dir, "explorer.exe"), "#!/bin/sh\necho \"$1\" > '" + dir + "/r.tmp'; mv '" + dir + "/r.tmp' '"
                + ShellReceived + "'\nexec '" + dir + "/RallaVik.DMF.LocalService' -c 'while kill -0 "
                + Process.GetCurrentProcess().Id + " 2>/dev/null; do sleep 1; done'\n");
            Process.Start("chmod", "+x \"" + dir + "/explorer.exe\" \"" + dir + "/RallaVik.DMF.LocalService\"").WaitForExit();
            Environment.SetEnvironmentVariable("WINDIR", dir);

            // The launcher is looked for beside RallaVik.DMF.ServiceProxy.dll (xunit's shadow copy, if any), and goes on only
            // when the service's file lies beside it.
            string install = ServiceUtility.GetAssemblyPath(), launcher = Path.Combine(install, "LocalServiceLauncher.exe");
            if (!File.Exists(launcher)) File.Copy(Path.Combine(ProgramRunner.OutputFolder, "LocalServiceLauncher.exe"), _createdLauncher = launcher);
            string service = Path.Combine(install, "RallaVik.DMF.LocalService.exe");
            if (!File.Exists(service)) File.WriteAllText(_createdService = service, "");

            _ = Task.Run(() =>
            {
                for (int i = 0; i < 600 && !File.Exists(ShellReceived); i++) Thread.Sleep(100);
                if (!File.Exists(ShellReceived)) return;
                var host = new ServiceHost(this);
                foreach (var endpoint in new[] { (typeof(ITraceService), "PipeDMFTraceProxy"), (typeof(IRegistryServices), "PipeDMFRegistry"),
                    (typeof(IServiceAsyncReady), "PipeDMFServiceAsyncProxy") })
                    host.AddServiceEndpoint(endpoint.Item1, LocalServiceChannel.CreateBinding("http://rallavik.com.au/localservices"), LocalServiceChannel.GetAddress(endpoint.Item2));
                host.Open();
                _host = host;
            });
        }

        public void CheckReady() { }
        public void WriteInformation(string message) => LastTrace = "information: " + message;
        public void WriteWarning(string message) => LastTrace = "warning: " + message;
        public void WriteError(string message) => LastTrace = "error: " + message;

        bool IRegistryServices.CheckReady() => true;
        public bool RegistryUnsubscribe() => true;

        public bool RegistrySubscribe()
        {
            Subscriber.TrySetResult(OperationContext.Current.GetCallbackChannel<IRegistryCallbacks>());
            return true;
        }

        public void Dispose()
        {
            _host?.Abort();
            Environment.SetEnvironmentVariable("WINDIR", _windir);
            if (_createdService != null) File.Delete(_createdService);
            if (_createdLauncher != null) File.Delete(_createdLauncher);
        }
    }
}
