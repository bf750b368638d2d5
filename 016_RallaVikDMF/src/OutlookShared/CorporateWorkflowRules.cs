using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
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
    public class CorporateWorkflowRules : IncomingWorkflowRules
    {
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
