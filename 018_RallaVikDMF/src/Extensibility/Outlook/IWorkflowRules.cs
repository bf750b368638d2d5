/*
 * Owns the list of workflow rules and turns them into and out of XML strings. It builds a RuleSet
 * with or without disabled rules, and matches a mail item against a RuleSet within a RuleScope.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Runtime.InteropServices;
using System.Xml.Schema;
using System.Workflow.Activities.Rules;

namespace RallaVik.DMF.Extensibility.Outlook
{
    [ComVisible(true)]
    [Guid("BEDC6798-A789-4E1D-863A-6909B7370816")]
    public interface IWorkflowRules
    {
        IList<IWorkflowRule> Rules { get; set; }
        IWorkflowRules DeserializeWorkflowRules(string xmlString);
        string SerializeWorkflowRulesToString(IWorkflowRules rules);
        RuleSet GetWorkflowRulesetIncludingDisabled();
        RuleSet GetWorkflowRuleset();
        IMatchedRule GetMatchedRuleLocation(RuleSet rs, IMailItem mailItem, RuleScope scope);
        /// <summary>
        /// stopRuleEvaluationAfterFirstMatch defaults to true. Callers wanting every match must
        /// pass false, while GetMatchedRuleLocation gives a single result.
        /// </summary>
        IList<IMatchedRule> GetMatchedRuleLocations(RuleSet rs, IMailItem mailItem,
                                                    RuleScope scope, bool stopRuleEvaluationAfterFirstMatch = true);
    }
}
