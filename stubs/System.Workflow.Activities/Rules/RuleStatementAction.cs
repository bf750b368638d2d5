// Stand-in for System.Workflow.Activities.Rules.RuleStatementAction (WF 3 rules, empty in Mono): assignments
// to a member of the object the rules run on.
using System.CodeDom;

namespace System.Workflow.Activities.Rules
{
    public class RuleStatementAction : RuleAction
    {
        public RuleStatementAction(CodeStatement codeDomStatement)
        {
            CodeDomStatement = codeDomStatement;
        }

        public CodeStatement CodeDomStatement { get; set; }

        public override bool Validate(RuleValidation validator) =>
            CodeDomStatement is CodeAssignStatement assign
                ? CodeDomEvaluator.Validate(assign.Left, validator) && CodeDomEvaluator.Validate(assign.Right, validator)
                : CodeDomEvaluator.Fail(validator, "Statement " + CodeDomStatement?.GetType().Name + " is not supported.");

        public override void Execute(RuleExecution context)
        {
            var assign = (CodeAssignStatement)CodeDomStatement;
            var property = (CodePropertyReferenceExpression)assign.Left;
            var target = CodeDomEvaluator.Evaluate(property.TargetObject, context.ThisObject);
            target.GetType().GetProperty(property.PropertyName).SetValue(target, CodeDomEvaluator.Evaluate(assign.Right, context.ThisObject));
        }
    }
}
