using System;
using System.Diagnostics;
using System.IO;
using System.ServiceModel;
using System.Threading.Tasks;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.Models;
using Xunit;

namespace DMF.Tests
{
    /// <summary>
    /// The local service's duplex cache endpoint (ILocalDMFService on PipeDMFCache) as far as LocalServiceEvents uses it:
    /// the ready check and Subscribe, whose callback channel is kept to call back. The clients go on only while a process
    /// named RallaVik.DMF.LocalService runs in the session: when none does (the launcher test has not run), a copy of sh of
    /// that name runs until the fixture ends.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public sealed class LocalCacheServiceStandIn : ILocalDMFService, IDisposable
    {
        public readonly TaskCompletionSource<IMessageCallbacks> Subscriber = new TaskCompletionSource<IMessageCallbacks>();
        private readonly ServiceHost _host;
        private readonly Process _service;

        public LocalCacheServiceStandIn()
        {
            if (Process.GetProcessesByName("RallaVik.DMF.LocalService").Length == 0)
            {
                _service = ProgramRunner.StartLocalServiceNamesake();
            }

            _host = new ServiceHost(this);
            _host.AddServiceEndpoint(typeof(ILocalDMFService), LocalServiceChannel.CreateBinding("http://rallavik.com.au/localservices"),
                LocalServiceChannel.GetAddress("PipeDMFCache"));
            _host.Open();
        }

        public bool CheckReady() => true;

        public bool Subscribe()
        {
            Subscriber.TrySetResult(OperationContext.Current.GetCallbackChannel<IMessageCallbacks>());
            return true;
        }

        public bool Unsubscribe() => true;
        public void NotifyServiceReady() { }
        public RecentRootVM GetRecents() => throw new NotSupportedException();
        public FavouriteRootVM GetFavorites(bool forceRefresh = false) => throw new NotSupportedException();
        public string GetQat() => throw new NotSupportedException();
        public void GetUpdates(IDMFItemsCollection filestocheck) => throw new NotSupportedException();
        public string ThrowException() => throw new NotSupportedException();

        public void Dispose()
        {
            _host.Abort();
            if (_service != null && !_service.HasExited)
            {
                _service.Kill();
                _service.WaitForExit();
            }
        }
    }

    public class LocalServiceEventsTests : IClassFixture<LocalCacheServiceStandIn>
    {
        private readonly LocalCacheServiceStandIn _service;

        public LocalServiceEventsTests(LocalCacheServiceStandIn service) => _service = service;

        private async Task<IMessageCallbacks> SubscriberAsync()
        {
            Assert.Same(_service.Subscriber.Task, await Task.WhenAny(_service.Subscriber.Task, Task.Delay(60000)));
            return await _service.Subscriber.Task;
        }

        [Fact]
        public async Task ConfigurationDataUpdated_IsRaisedWithThePathTheServiceSends()
        {
            var updated = new TaskCompletionSource<string>();
            LocalServiceEvents.Current.ConfigurationDataUpdated += (s, path) => updated.TrySetResult(path);

            (await SubscriberAsync()).PublishConfigurationDataUpdated("/config/dmf.xml");

            Assert.Same(updated.Task, await Task.WhenAny(updated.Task, Task.Delay(30000)));
            Assert.Equal("/config/dmf.xml", await updated.Task);
        }

        [Fact]
        public async Task CommandExecuted_IsRaisedWithTheRemoteCommandTheServiceSends()
        {
            var executed = new TaskCompletionSource<RemoteCommand>();
            LocalServiceEvents.Current.CommandExecuted += (s, command) => executed.TrySetResult(command);

            (await SubscriberAsync()).ProcessExecuteCommand(new RemoteCommand(CommandNames.NavigateToUrlCommand, CommandCategory.Tree, "https://sp.example/sites/a", 42));

            Assert.Same(executed.Task, await Task.WhenAny(executed.Task, Task.Delay(30000)));
            RemoteCommand received = await executed.Task;
            Assert.Equal("NavigateToUrl", received.Name);
            Assert.Equal(CommandCategory.Tree, received.Category);
            Assert.Equal("https://sp.example/sites/a", received.Parameter);
            Assert.Equal(42, received.TargetWindowHandle);
        }
    }
}
