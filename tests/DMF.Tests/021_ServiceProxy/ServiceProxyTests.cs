using System;
using System.IO;
using System.Threading.Tasks;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceProxy.Utilities;
using Xunit;

namespace DMF.Tests
{
    /// <summary>
    /// The clients of the local service on LocalServiceChannel's channel (net.tcp on 127.0.0.1 under Mono). Whichever test
    /// comes first finds no service process, starts the launcher and retries until the stand-in service answers.
    /// </summary>
    public class ServiceProxyTests : IClassFixture<LocalServiceStandIn>
    {
        private readonly LocalServiceStandIn _service;

        public ServiceProxyTests(LocalServiceStandIn service) => _service = service;

        [Fact]
        public async Task EnsureLocalServiceReady_StartsTheLauncherAndRetriesUntilTheServiceAnswers()
        {
            Assert.True(await ServiceUtility.EnsureLocalServiceReadyAsync(TimeSpan.FromSeconds(60)));
            Assert.Equal(Path.Combine(ServiceUtility.GetAssemblyPath(), "RallaVik.DMF.LocalService.exe"), File.ReadAllText(_service.ShellReceived).Trim());
        }

        [Fact]
        public void Tracing_CallsTheTraceService()
        {
            Tracing.WriteWarning("disk low");
            Assert.Equal("warning: disk low", _service.LastTrace);
        }

        [Fact]
        public async Task RegistryServiceEvents_RaisesServersUpdated_WhenTheServiceCallsBack()
        {
            var updated = new TaskCompletionSource<bool>();
            RegistryServiceEvents.Current.ServersUpdated += (s, e) => updated.TrySetResult(true);
            // Other test classes may have created the singleton (through DMFSettings) while no registry service
            // was listening; it subscribes once, so it is asked to subscribe again to this stand-in.
            typeof(RegistryServiceEvents).BaseType.GetMethod("Subscribe", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
                .Invoke(RegistryServiceEvents.Current, null);

            Assert.Same(_service.Subscriber.Task, await Task.WhenAny(_service.Subscriber.Task, Task.Delay(60000)));
            (await _service.Subscriber.Task).ServersUpdated();
            Assert.Same(updated.Task, await Task.WhenAny(updated.Task, Task.Delay(30000)));
        }
    }
}
