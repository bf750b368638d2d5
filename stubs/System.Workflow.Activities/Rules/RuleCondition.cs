// Stand-in for System.Workflow.Activities.Rules.RuleCondition (WF 3 rules, empty in Mono).
namespace System.Workflow.Activities.Rules
{
    public abstract class RuleCondition
    {
        public abstract bool Validate(RuleValidation validation);

        public abstract bool Evaluate(RuleExecution execution);
    }
}
