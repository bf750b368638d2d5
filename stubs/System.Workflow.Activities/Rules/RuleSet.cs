// Stand-in for System.Workflow.Activities.Rules.RuleSet (WF 3 rules, empty in Mono). Rules run once each,
// in the order they were added, until a halt action.
using System.Collections.Generic;

namespace System.Workflow.Activities.Rules
{
    public class RuleSet
    {
        public RuleSet()
        {
        }

        public RuleSet(string name)
        {
            Name = name;
        }

        public string Name { get; set; }

        public ICollection<Rule> Rules { get; } = new List<Rule>();

        public bool Validate(RuleValidation validation)
        {
            foreach (var rule in Rules)
            {
                rule.Condition.Validate(validation);
                foreach (var action in rule.ThenActions)
                {
                    action.Validate(validation);
                }
            }

            return validation.Errors.Count == 0;
        }

        public void Execute(RuleExecution ruleExecution)
        {
            foreach (var rule in Rules)
            {
                if (!rule.Condition.Evaluate(ruleExecution))
                {
                    continue;
                }

                foreach (var action in rule.ThenActions)
                {
                    action.Execute(ruleExecution);
                    if (ruleExecution.Halted)
                    {
                        return;
                    }
                }
            }
        }
    }
}
