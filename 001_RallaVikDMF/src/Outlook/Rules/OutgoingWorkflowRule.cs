/*
 * Counterpart of IncomingWorkflowRule for outgoing rules: it adds no members to WorkflowRule, and
 * both constructors pass straight to the base.
 */
using RallaVik.DMF.Extensibility.Outlook;
using System.Runtime.Serialization;

namespace RallaVik.DMF.Outlook.Rules
{
    [DataContract]
    public class OutgoingWorkflowRule : WorkflowRule
    {
        public OutgoingWorkflowRule() : base()
        {            
        }

        public OutgoingWorkflowRule(string name, string path, string webAppPath) : base(name, path, webAppPath)
        {            
        }
    }
}
