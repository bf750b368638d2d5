// Stand-in for System.Workflow.Activities.Rules.RuleAction (WF 3 rules, empty in Mono).
namespace System.Workflow.Activities.Rules
{
    public abstract class RuleAction
    {
        public abstract bool Validate(RuleValidation validator);

        public abstract void Execute(RuleExecution context);
    }
}
