// Stand-in for System.Workflow.Activities.Rules.RuleHaltAction (WF 3 rules, empty in Mono).
namespace System.Workflow.Activities.Rules
{
    public class RuleHaltAction : RuleAction
    {
        public override bool Validate(RuleValidation validator) => true;

        public override void Execute(RuleExecution context) => context.Halted = true;
    }
}
