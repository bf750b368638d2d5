using System.Collections.Generic;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.Outlook.Rules;
using Xunit;

namespace DMF.Tests.OutlookRules
{
    // Runs the rule sets through System.Workflow.Activities: under Mono that is the stand-in in
    // stubs/System.Workflow.Activities (MONO_GAC_PREFIX=<bin>/monogac).
    public class RuleMatchingTests
    {
        private sealed class Mail : IMailItem, IWorkflowRuleItem
        {
            public string Body { get; set; } = "";
            public string Subject { get; set; } = "";
            public string To { get; set; }
            public string CC { get; set; }
            public string BCC { get; set; }
            public string From { get; set; }
            public string Location { get; set; }
            public string WebAppUrl { get; set; }
            public string ToSMTPAddresses => "";
            public string ToAddresses => "";
            public string FromSMTPAddresses => "";
            public string FromAddresses => "";
            public string CCSMTPAddresses => "";
            public string CCAddresses => "";
            public string BCCSMTPAddresses => "";
            public string BCCAddresses => "";
            public IDictionary<string, string> DefaultMetadata { get; set; }
            public string TransportMessageHeaders => "";
        }

        private static WorkflowExpression Exp(string property, string keywords, RuleMatchType type, bool caseSensitive = false, bool entireWord = false) =>
            new WorkflowExpression { MailProperty = new ExpressionProperty(property, property), Keywords = keywords, KeywordMatchType = type, CaseSensitive = caseSensitive, MatchEntireWord = entireWord };

        private static OutgoingWorkflowRule Rule(string name, params WorkflowExpression[] expressions)
        {
            var rule = new OutgoingWorkflowRule(name, "https://sp/sites/" + name, "https://sp");
            foreach (var e in expressions) rule.Expressions.Add(e);
            return rule;
        }

        [Fact]
        public void MailIsFiledByTheFirstEnabledValidRuleItMatches()
        {
            var rules = new OutgoingWorkflowRules();
            rules.Rules.Add(Rule("Off", Exp("Subject", "invoice", RuleMatchType.Any)).With(r => r.RuleEnabled = false));
            rules.Rules.Add(Rule("Broken", Exp("NoSuchProperty", "invoice", RuleMatchType.Any)));
            rules.Rules.Add(Rule("Whole", Exp("Subject", "cat", RuleMatchType.Any, entireWord: true)));
            rules.Rules.Add(Rule("Invoices", Exp("Subject", "invoice bill", RuleMatchType.Any), Exp("Body", "draft", RuleMatchType.None)));
            rules.Rules.Add(Rule("Exact", Exp("Subject", "Report Q1", RuleMatchType.All, caseSensitive: true), Exp("Subject", "zzz", RuleMatchType.Regex)));
            var ruleSet = rules.GetWorkflowRuleset();

            IMatchedRule Match(string subject, string body = "") => rules.GetMatchedRuleLocation(ruleSet, new Mail { Subject = subject, Body = body }, RuleScope.Outgoing);

            var invoice = Match("concatenate INVOICE", "final");
            Assert.Equal(("Invoices", "https://sp/sites/Invoices", "https://sp"), (invoice.RuleName, invoice.SavePath, invoice.SaveWebAppPath));
            Assert.Equal("Whole", Match("the Cat sat").RuleName);
            Assert.Equal("Exact", Match("Q1 Report").RuleName);
            Assert.Null(Match("report q1").SavePath);
            Assert.Null(Match("bill", "Draft copy").RuleName);
        }

        [Fact]
        public void KeywordsSeparatedByMoreThanOneSpace_MatchOnlyMailHoldingAKeyword()
        {
            var rules = new OutgoingWorkflowRules();
            rules.Rules.Add(Rule("Invoices", Exp("Subject", "invoice  bill", RuleMatchType.Any)));
            var ruleSet = rules.GetWorkflowRuleset();

            Assert.Null(rules.GetMatchedRuleLocation(ruleSet, new Mail { Subject = "Lunch" }, RuleScope.Outgoing).RuleName);
            Assert.Equal("Invoices", rules.GetMatchedRuleLocation(ruleSet, new Mail { Subject = "Your bill" }, RuleScope.Outgoing).RuleName);
        }
    }
}
