using System.Collections.Generic;
using RallaVik.DMF.Extensibility.Outlook;

namespace RallaVik.DMF.Outlook.Rules
{
    /// <summary>
    /// One rule of the older stored format (DMFWorkflowRules), read with the XmlSerializer.
    /// </summary>
    public class DMFWorkflowRule
    {
        public string Name { get; set; }

        public bool RuleEnabled { get; set; }

        public string SavePath { get; set; }

        public string SaveWebAppPath { get; set; }

        public List<DMFWorkflowExpression> Expressions { get; set; } = new List<DMFWorkflowExpression>();

        /// <summary>
        /// Builds the same rule as a current rule with these values.
        /// </summary>
        public System.Workflow.Activities.Rules.Rule GetWorkflowRule()
        {
            var rule = new IncomingWorkflowRule(Name, SavePath, SaveWebAppPath);
            foreach (var exp in Expressions)
            {
                rule.Expressions.Add(new WorkflowExpression { CaseSensitive = exp.CaseSensitive, Keywords = exp.Keywords, MailProperty = exp.MailProperty, KeywordMatchType = (RuleMatchType)exp.KeywordMatchType });
            }

            return rule.GetWorkflowRule();
        }
    }

    public class DMFWorkflowExpression
    {
        public bool CaseSensitive { get; set; }

        public string Keywords { get; set; }

        public ExpressionProperty MailProperty { get; set; }

        public MatchType KeywordMatchType { get; set; }
    }
}
