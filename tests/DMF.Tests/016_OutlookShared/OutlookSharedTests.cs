using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.Office.Interop.Outlook;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.Outlook.Rules;
using RallaVik.DMF.OutlookShared;
using RallaVik.DMF.OutlookShared.Monitor;
using Xunit;

namespace DMF.Tests
{
    /// <summary>016 on the Outlook stand-in: folder monitoring with the incoming rules, corporate filing tags.</summary>
    public class OutlookSharedTests
    {
        private static WorkflowExpression SubjectContains(string keywords) =>
            new WorkflowExpression { MailProperty = new ExpressionProperty("Subject", "Subject"), Keywords = keywords };

        private static MailItemClass NewMail(ApplicationClass outlook, string subject)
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
                Expressions = new List<IWorkflowExpression> { SubjectContains("[P-1234]") },
            });
            var item = new WorkflowOutlookItem(mail);

            EmailFilingUtilities.InsertFilingTagIntoEmailSubject(rules, item, "[P-1234]", "Project 1234");

            Assert.Equal("Quote for the new office [P-1234]", mail.Subject);
            var found = rules.GetMatchedRuleLocations(rules.GetWorkflowRulesetContainingSubjectExpression(), new WorkflowOutlookItem(mail), RuleScope.Both, false);
            Assert.Equal("https://sp.example/sites/projects/P1234", found.Single().SavePath);
        }
    }
}
