using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.ServiceModel;
using RallaVik.DMF.Interop;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.WPFExtensions.Commands;
using Xunit;
using InteropCommandCategory = RallaVik.DMF.Interop.Types.CommandCategory;
using TreeCommands = RallaVik.DMF.Interop.Types.TreeCommands;

namespace DMF.Tests.Interop
{
    /// <summary>ILocalDMFServiceNoCallBack as far as the ready check and remote commands go (same name and namespace on the wire).</summary>
    [ServiceContract(Name = "ILocalDMFServiceNoCallBack", Namespace = "http://vendor.example/localservices")]
    public interface IRemoteCommandService
    {
        [OperationContract]
        bool CheckReady();

        [OperationContract]
        void ExecuteCommand(RemoteCommand command);
    }

    /// <summary>The local service's PipeDMFCache endpoint, keeping the commands it is sent; a process of the service's name runs meanwhile.</summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public sealed class RemoteCommandServiceStandIn : IRemoteCommandService, IDisposable
    {
        public readonly ConcurrentQueue<RemoteCommand> Received = new ConcurrentQueue<RemoteCommand>();
        private readonly ServiceHost _host;
        private readonly Process _process;

        public RemoteCommandServiceStandIn()
        {
            string process = Path.Combine(ProgramRunner.NewFolder(), "RallaVik.DMF.LocalService");
            File.Copy("/bin/sh", process);
            Process.Start("chmod", "+x \"" + process + "\"").WaitForExit();
            _process = Process.Start(new ProcessStartInfo(process, "-c 'while true; do sleep 1; done'") { UseShellExecute = false });

            _host = new ServiceHost(this);
            _host.AddServiceEndpoint(typeof(IRemoteCommandService), LocalServiceChannel.CreateBinding("http://rallavik.com.au/localservices"),
                LocalServiceChannel.GetAddress("PipeDMFCache"));
            _host.Open();
        }

        public bool CheckReady() => true;

        public void ExecuteCommand(RemoteCommand command) => Received.Enqueue(command);

        public void Dispose()
        {
            _host.Abort();
            _process.Kill();
            _process.WaitForExit();
        }
    }

    public class RemoteCommandManagerTests : IClassFixture<RemoteCommandServiceStandIn>
    {
        private readonly RemoteCommandServiceStandIn _service;

        public RemoteCommandManagerTests(RemoteCommandServiceStandIn service) => _service = service;

        [Fact]
        public void ExecuteCommand_SendsTheTreeCommandWithItsParameterAndWindow_ToTheService()
        {
            while (_service.Received.TryDequeue(out _)) { }

            using (var manager = new RemoteCommandManager())
                manager.ExecuteCommand(TreeCommands.NavigateToUrl, "https://sp.example/sites/new", 4242L);

            Assert.True(_service.Received.TryDequeue(out var command));
            Assert.Equal("NavigateToUrl", command.Name);
            Assert.Equal(CommandCategory.Tree, command.Category);
            Assert.Equal("https://sp.example/sites/new", command.Parameter);
            Assert.Equal(4242L, command.TargetWindowHandle);
        }

        [Fact]
        public void ExecuteCommand_WithACategoryOutsideTheList_IsRefusedWithoutSending()
        {
            while (_service.Received.TryDequeue(out _)) { }

            using (var manager = new RemoteCommandManager())
                Assert.Throws<ArgumentOutOfRangeException>(() => manager.ExecuteCommand("Refresh", (InteropCommandCategory)99));

            Assert.True(_service.Received.IsEmpty);
        }
    }
}
