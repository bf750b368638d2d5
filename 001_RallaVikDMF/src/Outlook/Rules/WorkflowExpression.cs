/*
 * Concrete data-contract expression with no members beyond WorkflowExpressionBase; KnownType lets
 * ExpressionProperty appear behind the interface-typed MailProperty.
 */
using RallaVik.DMF.Extensibility.Outlook;
using System.CodeDom;
using System.Runtime.Serialization;

namespace RallaVik.DMF.Outlook.Rules
{
    [DataContract]
    [KnownType(typeof(ExpressionProperty))]
    public class WorkflowExpression : WorkflowExpressionBase
    {
        public WorkflowExpression()
            : base()
        {
        }
    }
}
