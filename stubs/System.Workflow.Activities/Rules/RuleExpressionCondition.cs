// Stand-in for System.Workflow.Activities.Rules.RuleExpressionCondition (WF 3 rules, empty in Mono).
using System.CodeDom;

namespace System.Workflow.Activities.Rules
{
    public sealed class RuleExpressionCondition : RuleCondition
    {
        public RuleExpressionCondition(CodeExpression expression)
        {
            Expression = expression;
        }

        public CodeExpression Expression { get; set; }

        public override bool Validate(RuleValidation validation) => CodeDomEvaluator.Validate(Expression, validation);

        public override bool Evaluate(RuleExecution execution) => (bool)CodeDomEvaluator.Evaluate(Expression, execution.ThisObject);
    }
}
