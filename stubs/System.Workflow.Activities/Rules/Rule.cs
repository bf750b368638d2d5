// Stand-in for System.Workflow.Activities.Rules.Rule (WF 3 rules, empty in Mono).
using System.Collections.Generic;

namespace System.Workflow.Activities.Rules
{
    public class Rule
    {
        public Rule(string name)
        {
            Name = name;
        }

        public string Name { get; set; }

        public RuleCondition Condition { get; set; }

        public IList<RuleAction> ThenActions { get; } = new List<RuleAction>();
    }
}
