using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.Text.RegularExpressions;
using System.Workflow.Activities.Rules;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.Outlook.Rules;
using RallaVik.DMF.WPFExtensions.CEF;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.Extensibility;

namespace RallaVik.DMF.OutlookShared
{
    /// <summary>
    /// The corporate e-mail filing rules (from the corporate rules file, through the local service). They are read as
    /// the incoming rules are; the filing tag they insert is found by the rules that look at the subject.
    /// </summary>
    [DataContract]
    [KnownType(typeof(CorporateWorkflowRule))]
    public class CorporateWorkflowRules : IncomingWorkflowRules, IWorkflowRules
    {
        /// <summary>
        /// The rules of the set that match the mail, each with the filing tag its subject expression finds in the
        /// subject; no match, an empty list.
        /// </summary>
        public new IList<IMatchedRule> GetMatchedRuleLocations(RuleSet rs, IMailItem mailItem, RuleScope scope, bool stopRuleEvaluationAfterFirstMatch = true)
        {
            var matches = new List<IMatchedRule>();
            foreach (var rule in rs?.Rules ?? Enumerable.Empty<Rule>())
            {
                var single = new RuleSet(rs.Name);
                single.Rules.Add(rule);
                var match = base.GetMatchedRuleLocations(single, mailItem, scope).FirstOrDefault();
                if (string.IsNullOrEmpty(match?.SavePath)) continue;
                var subjectExpression = Rules.FirstOrDefault(r => r.Name == match.RuleName)?.Expressions?
                    .FirstOrDefault(e => string.Equals(e.MailProperty?.PropertyName, "Subject", System.StringComparison.OrdinalIgnoreCase));
                if (subjectExpression != null && mailItem.Subject != null)
                    match.TrackingTag = Regex.Match(mailItem.Subject, subjectExpression.Keywords).Value;
                matches.Add(match);
                if (stopRuleEvaluationAfterFirstMatch) break;
            }
            return matches;
        }

        public new IWorkflowRules DeserializeWorkflowRules(string xmlString)
        {
            var rules = base.DeserializeWorkflowRules(xmlString) as IncomingWorkflowRules;
            return rules == null ? null : new CorporateWorkflowRules { Rules = rules.Rules };
        }

        /// <summary>The enabled rules with an expression on the subject (those that find a filing tag there).</summary>
        public RuleSet GetWorkflowRulesetContainingSubjectExpression()
        {
            var set = new RuleSet("MailRules");
            foreach (var rule in Rules.Where(r => r.RuleEnabled && r.Expressions != null &&
                r.Expressions.Any(e => string.Equals(e.MailProperty?.PropertyName, "Subject", System.StringComparison.OrdinalIgnoreCase))))
                set.Rules.Add(rule.GetWorkflowRule());
            return set;
        }
    }

    internal static class TreeItemVMExtensions
    {
        public static ISPLocation GetLocationOfTreeItem(this TreeItemVM treeItem) => CefUtility.GetLocationOfTreeItem(treeItem);
    }
}
