using System.Collections.Generic;
using System.Workflow.Activities.Rules;
using System.Workflow.ComponentModel.Serialization;
using System;

namespace RallaVik.DMF.Extensibility.Outlook
{
    /// <summary>
    /// Denotes when workflow automtion should be executed.
    /// </summary>
    [Flags]
    public enum RuleScope
    {
        /// <summary>
        /// no scope specified
        /// </summary>
        None = 0,

        /// <summary>
        /// applies to incoming items
        /// </summary>
        Incoming = 0x01,

        /// <summary>
        /// applies to outgoing items
        /// </summary>
        Outgoing = 0x02,

        /// <summary>
        /// Applies to both incoming + outgoing (default)
        /// </summary>
        Both = 0x03,
    }

    /// <summary>
    /// A rule pairs its expressions with the locations where matching mail is saved. Scope is held
    /// as text while the matching calls take a RuleScope, where Both equals Incoming | Outgoing.
    /// </summary>
    public interface IWorkflowRule
    {
        IList<IWorkflowExpression> Expressions { get; set; }
        string SavePath { get; set; }
        string SaveWebAppPath { get; set; }
        /// <summary>
        /// Used to denote when workflow automtaion
        /// will be evaluated.
        /// </summary>
        string Scope { get; set; }
    }

    /// <summary>
    /// Target location, web app and default metadata applied to an item a rule files.
    /// </summary>
    public interface IWorkflowRuleItem
    {
        string Location { get; set; }
        string WebAppUrl { get; set; }
        IDictionary<string, string> DefaultMetadata { get; set; }
    }

    public interface IWorkflowRules
    {
        RuleSet GetWorkflowRuleset();
        IList<IWorkflowRule> Rules { get; set; }
        IWorkflowRules DeserializeWorkflowRules(string xmlString);
		
		/// <summary>
		/// Returns a single matched rule for the item within the given scope.
		/// </summary>
		IMatchedRule GetMatchedRuleLocation(RuleSet rs, IMailItem mailItem, RuleScope scope);
		/// <summary>
		/// With the default of true, evaluation stops after the first match, so the list holds at
		/// most one rule unless false is passed.
		/// </summary>
		IList<IMatchedRule> GetMatchedRuleLocations(RuleSet rs, IMailItem mailItem, RuleScope scope, 
		                                            bool stopRuleEvaluationAfterFirstMatch = true);

    }
}
