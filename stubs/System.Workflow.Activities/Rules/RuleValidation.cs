// Stand-in for System.Workflow.Activities.Rules.RuleValidation (WF 3 rules, empty in Mono).
using System.Workflow.ComponentModel.Compiler;

namespace System.Workflow.Activities.Rules
{
    public class RuleValidation
    {
        public RuleValidation(Type thisType, ITypeProvider typeProvider)
        {
            ThisType = thisType;
        }

        public Type ThisType { get; }

        public ValidationErrorCollection Errors { get; } = new ValidationErrorCollection();
    }
}
