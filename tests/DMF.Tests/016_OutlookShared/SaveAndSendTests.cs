using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using System.Threading.Tasks;
using Microsoft.Office.Interop.Outlook;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.Outlook.Rules;
using RallaVik.DMF.OutlookShared;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Outlook;
using Xunit;
using Form = System.Windows.Forms.Form;

namespace DMF.Tests
{
    /// <summary>ILocalDMFServiceNoCallBack as far as saving and save-on-send go (same contract name and namespace).</summary>
    [ServiceContract(Name = "ILocalDMFServiceNoCallBack", Namespace = "http://vendor.example/localservices")]
    public interface IOutlookLocalService
    {
        [OperationContract] bool CheckReady();
        [OperationContract] string GetPEFServerUrl();
        [OperationContract] string GetClientExactFileName();
        [OperationContract] string IsEntryIdInCache(string entryId, string subject, DateTime sentTime);
        [OperationContract] void UpdateEntryIdToCache(string entryId, string subject, DateTime sentTime, string operation, string saveOnSendOperation);
    }

    /// <summary>
    /// The local service on PipeDMFCache for the Outlook saves: the predictive filing (tracking) server, and the cache of
    /// mails being saved on send (entry id → operation).
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public sealed class OutlookLocalServiceStandIn : IOutlookLocalService, IDisposable
    {
        public const string TrackingServer = "https://sp.example";
        public readonly ConcurrentDictionary<string, string> SendCache = new ConcurrentDictionary<string, string>();
        private readonly ServiceHost _host;

        public OutlookLocalServiceStandIn()
        {
            _host = new ServiceHost(this);
            _host.AddServiceEndpoint(typeof(IOutlookLocalService), LocalServiceChannel.CreateBinding("http://rallavik.com.au/localservices"),
                LocalServiceChannel.GetAddress("PipeDMFCache"));
            _host.Open();
        }

        public bool CheckReady() => true;
        public string GetPEFServerUrl() => TrackingServer;
        public string GetClientExactFileName() => null;
        public string IsEntryIdInCache(string entryId, string subject, DateTime sentTime) => SendCache.TryGetValue(entryId, out string operation) ? operation : null;

        public void UpdateEntryIdToCache(string entryId, string subject, DateTime sentTime, string operation, string saveOnSendOperation)
        {
            if (operation == "Add") SendCache[entryId] = saveOnSendOperation;
            else SendCache.TryRemove(entryId, out _);
        }

        public void Dispose() => _host.Abort();
    }

    /// <summary>
    /// 016 / 017 saving mails from the Outlook stand-in: the selected mails through MessageHelper and the Outlook core, and
    /// save-on-send as the add-in's ItemSend handler runs it.
    /// </summary>
    public class SaveAndSendTests : IClassFixture<RegistryServiceStandIn>, IClassFixture<OutlookLocalServiceStandIn>
    {
        private readonly OutlookLocalServiceStandIn _service;

        public SaveAndSendTests(RegistryServiceStandIn registry, OutlookLocalServiceStandIn service)
        {
            _service = service;
            DMFApplication.InitialiseStrings();
        }

        /// <summary>Runs the job on a worker, closing the message boxes it shows; returns how many it showed.</summary>
        private static int RunClosingMessageBoxes(Func<Task> job)
        {
            var shown = new HashSet<Form>();
            var run = Task.Run(job);
            while (!run.Wait(200))
                foreach (var form in System.Windows.Forms.Application.OpenForms.Cast<Form>().Where(f => f.IsHandleCreated).ToList())
                    if (shown.Add(form)) form.BeginInvoke(new System.Action(form.Close));
            run.GetAwaiter().GetResult();
            return shown.Count;
        }

        /// <summary>The add-in's ItemSend handler (024 AdxOutlookEvents_ItemSend): with save-on-send on, SendAndSave decides.</summary>
        private static void HandleItemSendAsTheAddInDoes(ApplicationClass outlook)
        {
            outlook.ItemSend += (object item, ref bool cancel) =>
            {
                if (DMFUtilities.DMFSettings.Current.SaveOnSendNoRules.Value)
                    cancel = new SendAndSave(outlook, new OutlookItems(), new ClsOutlookExplorerExtension(), item).OutlookApplication_ItemSendAsync(item).GetAwaiter().GetResult();
            };
        }

        /// <summary>Save on send, with the user's rule filing mails about invoices to the finance library.</summary>
        private static void SaveOnSendWithInvoiceRule()
        {
            var rules = new OutgoingWorkflowRules();
            rules.Rules.Add(new OutgoingWorkflowRule("Invoices", "https://sp.example/sites/fin/Invoices", "https://sp.example")
            {
                Scope = "Outgoing",
                RuleEnabled = true,
                Expressions = new List<IWorkflowExpression> { new WorkflowExpression { MailProperty = new ExpressionProperty("Subject", "Subject"), Keywords = "invoice" } },
            });
            var options = DMFUtilities.DMFSettings.Current;
            options.SaveOnSendNoRules.Value = true;
            options.SaveOnSend.Value = true;
            options.SaveOnSendRules.Value = rules.SerializeWorkflowRulesToString(rules);
        }

        [Fact]
        public void SaveSelected_TwoMails_ReachTheOutlookCoresSavePipeline()
        {
            var outlook = new ApplicationClass();
            var inbox = (FolderClass)outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox);
            var first = OutlookSharedTests.NewMail(outlook, "Invoice 4711");
            var second = OutlookSharedTests.NewMail(outlook, "Invoice 4712");
            foreach (var mail in new[] { first, second })
            {
                mail.Sent = true;
                mail.SentOn = new DateTime(2024, 3, 22, 9, 30, 0);
                inbox.ItemsObject.Insert(mail);
            }
            outlook.ActiveExplorerObject.Select(first, second);
            var items = new OutlookItems();

            // With no exact file name configured, the Outlook core (clsOutlookExplorer.ProcessEmailAsync) asks for the location
            // in the WPF save dialog, whose window classes Mono cannot load. BulkEmailSave_DMFPipeAsync reports it as a failed save.
            int messages = RunClosingMessageBoxes(() => MessageHelper.SaveSelectedAsync(outlook, null, null, items, new ClsOutlookExplorerExtension()));

            Assert.Equal(new[] { first.EntryID, second.EntryID }, items.ItemData.Select(d => d.EntryId));
            Assert.All(items.ItemData, d => Assert.IsType<TrackingTagOutlookData>(d));
            Assert.Equal((inbox.EntryID, inbox.StoreID), (items.FolderId, items.StoreId));
            Assert.Equal(1, messages);
        }

        [Fact]
        public void SaveOnSend_MailMatchingTheUsersRule_IsSentAndLeftToTheRule()
        {
            SaveOnSendWithInvoiceRule();
            var outlook = new ApplicationClass();
            HandleItemSendAsTheAddInDoes(outlook);
            var mail = OutlookSharedTests.NewMail(outlook, "Invoice 4711 for March");

            Task.Run(() => mail.Send()).GetAwaiter().GetResult();

            Assert.True(mail.Sent);
            Assert.Contains(mail, ((FolderClass)outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail)).ItemsObject.List);
            Assert.Equal(SaveOnSendOperation.ProcessOutgoingRule.ToString(), _service.SendCache[mail.EntryID]);
        }

        [Fact]
        public async Task SendAndSave_MailMatchingTheUsersRule_IsSentByTheAddIn()
        {
            SaveOnSendWithInvoiceRule();
            var outlook = new ApplicationClass();
            var mail = OutlookSharedTests.NewMail(outlook, "Invoice 4713 for March");
            mail.Display();

            await Task.Run(() => MessageHelper.SendAndSaveAsync(outlook, false, new OutlookItems(), new ClsOutlookExplorerExtension()));

            Assert.True(mail.Sent);
            Assert.Contains(mail, ((FolderClass)outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail)).ItemsObject.List);
        }

        [Fact]
        public void SaveOnSend_MailWhoseEarlierSaveDidNotFinish_IsHeldBackUntilItIsSentAgain()
        {
            SaveOnSendWithInvoiceRule();
            var outlook = new ApplicationClass();
            HandleItemSendAsTheAddInDoes(outlook);
            var mail = OutlookSharedTests.NewMail(outlook, "Invoice 4712 for March");
            _service.SendCache[mail.EntryID] = SaveOnSendOperation.Save.ToString();

            int messages = RunClosingMessageBoxes(() => Task.Run(() => mail.Send()));

            Assert.False(mail.Sent);
            Assert.False(_service.SendCache.ContainsKey(mail.EntryID));
            Assert.Equal(1, messages);

            Task.Run(() => mail.Send()).GetAwaiter().GetResult();

            Assert.True(mail.Sent);
            Assert.Equal(SaveOnSendOperation.ProcessOutgoingRule.ToString(), _service.SendCache[mail.EntryID]);
        }
    }
}
