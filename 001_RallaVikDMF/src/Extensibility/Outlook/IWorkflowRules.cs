/*
 * COM-imported rule collection that builds Windows Workflow RuleSets, with or without disabled
 * rules, converts to and from XML strings, and evaluates a RuleSet on a mail item within a
 * RuleScope. It returns one match, or a list that by default stops at the first.
 */
using System;

using System.Collections.Generic;

using System.Runtime.InteropServices;

using System.Workflow.Activities.Rules;



namespace RallaVik.DMF.Extensibility.Outlook

{

	[ComImport]

	[Guid("BEDC6798-A789-4E1D-863A-6909B7370816")]

	public interface IWorkflowRules

	{

		RuleSet GetWorkflowRulesetIncludingDisabled();



		RuleSet GetWorkflowRuleset();



		IList<IWorkflowRule> Rules { get; set; }



		IWorkflowRules DeserializeWorkflowRules(string xmlString);



        string SerializeWorkflowRulesToString(IWorkflowRules rules);



		IMatchedRule GetMatchedRuleLocation(RuleSet rs, IMailItem mailItem, RuleScope scope);



        IList<IMatchedRule> GetMatchedRuleLocations(RuleSet rs, IMailItem mailItem,

                                                    RuleScope scope, bool stopRuleEvaluationAfterFirstMatch = true);

	}

}
