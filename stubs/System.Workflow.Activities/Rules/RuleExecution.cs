// Stand-in for System.Workflow.Activities.Rules.RuleExecution (WF 3 rules, empty in Mono).
namespace System.Workflow.Activities.Rules
{
    public class RuleExecution
    {
        public RuleExecution(RuleValidation validation, object thisObject)
        {
            Validation = validation;
            ThisObject = thisObject;
        }

        public RuleValidation Validation { get; set; }

        public object ThisObject { get; }

        public bool Halted { get; set; }
    }
}
