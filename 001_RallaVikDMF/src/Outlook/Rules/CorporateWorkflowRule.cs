using System.Runtime.Serialization;

namespace RallaVik.DMF.Outlook.Rules
{
    /// <summary>
    /// A corporate e-mail filing rule. With a SavePathProperty its tag values come from a title
    /// of the selected location instead of its path segments.
    /// </summary>
    [DataContract]
    public class CorporateWorkflowRule : WorkflowRule
    {
    }
}
