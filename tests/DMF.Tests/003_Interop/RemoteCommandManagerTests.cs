using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.ServiceModel;
using Newtonsoft.Json.Linq;
using RallaVik.DMF.Interop;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.WPFExtensions.Commands;
using Xunit;
using Rest = RallaVik.DMF.ServiceTypes.Rest;
using InteropCommandCategory = RallaVik.DMF.Interop.Types.CommandCategory;
using TreeCommands = RallaVik.DMF.Interop.Types.TreeCommands;

namespace DMF.Tests.Interop
{
    /// <summary>ILocalDMFServiceNoCallBack as far as the ready check, remote commands and term suggestions go (same name and namespace on the wire).</summary>
    [ServiceContract(Name = "ILocalDMFServiceNoCallBack", Namespace = "http://vendor.example/localservices")]
    public interface IRemoteCommandService
    {
        [OperationContract]
        bool CheckReady();

        [OperationContract]
        void ExecuteCommand(RemoteCommand command);

        [OperationContract]
        Rest.TaxonomySuggestionsResult GetTaxonomySuggestionsResult(string webUrl, string matchInfoJson);
    }

    /// <summary>The local service's PipeDMFCache endpoint, keeping the commands it is sent and suggesting the terms of one term set; a process of the service's name runs meanwhile.</summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public sealed class RemoteCommandServiceStandIn : IRemoteCommandService, IDisposable
    {
        public readonly ConcurrentQueue<RemoteCommand> Received = new ConcurrentQueue<RemoteCommand>();
        public readonly Guid TermSetId = Guid.NewGuid();
        public readonly Dictionary<string, Guid> Terms = new Dictionary<string, Guid>
            { ["Finance"] = Guid.NewGuid(), ["Fire Safety"] = Guid.NewGuid(), ["Legal"] = Guid.NewGuid() };
        private readonly ServiceHost _host;
        private readonly Process _process;

        public RemoteCommandServiceStandIn()
        {
            _process = ProgramRunner.StartLocalServiceNamesake();

            _host = new ServiceHost(this);
            LocalServiceChannel.SupportTaskOperations(_host.AddServiceEndpoint(typeof(IRemoteCommandService),
                LocalServiceChannel.CreateBinding("http://rallavik.com.au/localservices"), LocalServiceChannel.GetAddress("PipeDMFCache")));
            _host.Open();
        }

        public bool CheckReady() => true;

        public void ExecuteCommand(RemoteCommand command) => Received.Enqueue(command);

        /// <summary>The terms of TermSetId starting with the typed text, when that term set is asked for.</summary>
        public Rest.TaxonomySuggestionsResult GetTaxonomySuggestionsResult(string webUrl, string matchInfoJson)
        {
            var matchInfo = JObject.Parse(matchInfoJson);
            var result = new Rest.TaxonomySuggestionsResult();
            if ((Guid)matchInfo["termSetList"] == TermSetId)
                result.Groups.Add(new Rest.TaxonomySuggestionGroup { Suggestions = Terms.Where(t => t.Key.StartsWith((string)matchInfo["start"], StringComparison.OrdinalIgnoreCase))
                    .Select(t => new Rest.TaxonomySuggestion { Id = t.Value.ToString(), DefaultLabel = t.Key }).ToList() });
            return result;
        }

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
