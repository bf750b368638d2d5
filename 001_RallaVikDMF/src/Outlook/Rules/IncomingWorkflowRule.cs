/*
 * Adds no members to WorkflowRule; the separate data-contract type marks a rule as incoming, and
 * both constructors pass straight to the base.
 */
using RallaVik.DMF.Extensibility.Outlook;
using System.Runtime.Serialization;

namespace RallaVik.DMF.Outlook.Rules
{
    [DataContract]
    public class IncomingWorkflowRule : WorkflowRule
    {        
        public IncomingWorkflowRule() : base()
        {            
        }

        public IncomingWorkflowRule(string name, string path, string webAppPath) : base(name, path, webAppPath)
        {            
        }        
    }
}
