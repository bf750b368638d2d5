using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Threading.Tasks;
using Microsoft.Office.Interop.Outlook;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.Outlook.Rules;
using RallaVik.DMF.OutlookShared;
using RallaVik.DMF.OutlookShared.Monitor;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using Xunit;

namespace DMF.Tests
{
    /// <summary>
    /// The registry service's user options on LocalServiceChannel's address (PipeDMFRegistry): one UserOptions kept in a
    /// temp folder, saved options recorded. Off Windows a process named RallaVik.DMF.LocalService (a copy of sh that
    /// ends with the tests) runs, so the clients find a service and start no launcher.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public sealed class RegistryServiceStandIn : IRegistryServicesNoCallBack, IDisposable
    {
        public readonly UserOptions Options = new UserOptions(ProgramRunner.NewFolder());
        public int Saves;
        private readonly ServiceHost _host;
        private readonly Process _serviceProcess;

        public RegistryServiceStandIn()
        {
            if (Environment.OSVersion.Platform == PlatformID.Unix)
            {
                _serviceProcess = ProgramRunner.StartLocalServiceNamesake();
            }
            DMFUtilities.DMFSettings.Current = Options;
            _host = new ServiceHost(this);
            LocalServiceChannel.SupportTaskOperations(_host.AddServiceEndpoint(typeof(IRegistryServicesNoCallBack),
                LocalServiceChannel.CreateBinding("http://rallavik.com.au/localservices"), LocalServiceChannel.GetAddress("PipeDMFRegistry")));
            _host.Open();
        }

        public bool CheckReady() => true;
        public UserOptions GetUserOptions() => Options;
        public void SaveUserOptions(UserOptions options) => Saves++;
        public List<Server> GetServers() => new List<Server>();
        public void PublishLatestServers() { }
        public UserOptions ImportUserOptions(string path) => throw new NotSupportedException();
        public void SetSearchSiteTreeConfig(string serverPath, string configdata) => throw new NotSupportedException();
        public string GetSearchSiteTreeConfig(string serverPath) => throw new NotSupportedException();
        public Task SaveServersAsync(List<Server> servers) => Task.CompletedTask;
        public ServerBuildType GetServerBuildType(string url) => ServerBuildType.None;
        public void ReloadUserOptions() { }

        public void Dispose()
        {
            _host.Abort();
            if (_serviceProcess != null && !_serviceProcess.HasExited) _serviceProcess.Kill();
        }
    }

    /// <summary>016 on the Outlook stand-in: folder monitoring with the incoming rules, corporate filing tags.</summary>
    public class OutlookSharedTests : IClassFixture<RegistryServiceStandIn>
    {
        private readonly RegistryServiceStandIn _registry;

        public OutlookSharedTests(RegistryServiceStandIn registry) => _registry = registry;

        private static WorkflowExpression SubjectContains(string keywords) =>
            new WorkflowExpression { MailProperty = new ExpressionProperty("Subject", "Subject"), Keywords = keywords };

        internal static MailItemClass NewMail(ApplicationClass outlook, string subject)
        {
            var mail = (MailItemClass)outlook.CreateItem(OlItemType.olMailItem);
            mail.Subject = subject;
            mail.SenderName = "Ann Sender";
            mail.SenderEmailAddress = "ann@example.com";
            mail.To = "bob@example.com";
            return mail;
        }

        [Fact]
        public async Task FolderMonitor_NewItemInMonitoredFolder_RunsTheIncomingRules()
        {
            var outlook = new ApplicationClass();
            var inbox = (FolderClass)outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox);
            var rules = new IncomingWorkflowRules();
            rules.Rules.Add(new IncomingWorkflowRule("Invoices", "https://sp.example/sites/fin/Invoices", "https://sp.example")
            {
                Scope = "Incoming",
                RuleEnabled = true,
                Expressions = new List<IWorkflowExpression> { SubjectContains("invoice") },
            });
            var matched = new TaskCompletionSource<IList<IMatchedRule>>();

            using (var monitor = new FolderMonitor(inbox, MonitoredProperty.ReceivedTime, false))
            {
                monitor.NewItem += (s, e) => matched.TrySetResult(rules.GetMatchedRuleLocations(rules.GetWorkflowRuleset(), new WorkflowOutlookItem(e.Item), RuleScope.Incoming, false));
                inbox.ItemsObject.Insert(NewMail(outlook, "Invoice 4711 for March"));

                Assert.Same(matched.Task, await Task.WhenAny(matched.Task, Task.Delay(30000)));
            }
            Assert.Equal("https://sp.example/sites/fin/Invoices", matched.Task.Result.Single().SavePath);
        }

        [Fact]
        public void FolderMonitor_ItemInAnotherFolder_IsNotReported()
        {
            var outlook = new ApplicationClass();
            var inbox = outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox);
            var sent = (FolderClass)outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail);
            int reported = 0;
            using (var monitor = new FolderMonitor(inbox, MonitoredProperty.ReceivedTime, true))
            {
                monitor.NewItem += (s, e) => reported++;
                sent.ItemsObject.Insert(NewMail(outlook, "Invoice 4712"));
            }
            Assert.Equal(0, reported);
        }

        [Fact]
        public void CorporateFilingTag_InsertedIntoTheSubject_IsFoundAgainByTheRules()
        {
            var outlook = new ApplicationClass();
            var mail = NewMail(outlook, "Quote for the new office");
            var rules = new CorporateWorkflowRules();
            rules.Rules.Add(new CorporateWorkflowRule
            {
                Name = "Project 1234",
                SavePath = "https://sp.example/sites/projects/P1234",
                SaveWebAppPath = "https://sp.example",
                Scope = "Both",
                RuleEnabled = true,
                Expressions = new List<IWorkflowExpression>
                {
                    new WorkflowExpression { MailProperty = new ExpressionProperty("Subject", "Subject"), Keywords = @"PRJ\-\d+", MatchEntireWord = true },
                },
            });
            var item = new WorkflowOutlookItem(mail);

            EmailFilingUtilities.InsertFilingTagIntoEmailSubject(rules, item, "PRJ-1234", "Project 1234");

            Assert.Equal("Quote for the new office PRJ-1234", mail.Subject);
            Assert.Equal(("PRJ-1234", "Project 1234"), (_registry.Options.RecentTags.Value[0].Tag, _registry.Options.RecentTags.Value[0].Name));
            Assert.Equal(1, _registry.Saves);
            var found = rules.GetMatchedRuleLocations(rules.GetWorkflowRulesetContainingSubjectExpression(), new WorkflowOutlookItem(mail), RuleScope.Both, false);
            Assert.Equal("https://sp.example/sites/projects/P1234", found.Single().SavePath);
            Assert.Equal("PRJ-1234", found.Single().TrackingTag);
        }
    }
}
