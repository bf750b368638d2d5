/*
 * A rule that groups expressions with a name, scope, save paths and flags, and converts itself to
 * Windows Workflow form. GetWorkflowRule yields a Rule, and GetWorkflowExpression yields a CodeDom
 * CodeExpression.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Xml.Serialization;
using System.CodeDom;
using System.Workflow.Activities.Rules;

namespace RallaVik.DMF.Extensibility.Outlook
{
    [ComVisible(true)]
    [Guid("4BF490EC-5162-4B7E-9287-13483CA425D8")]
    public partial interface IWorkflowRule
    {
        IList<IWorkflowExpression> Expressions { get; set; }
        bool RuleEnabled { get; set; }
        string SavePath { get; set; }
        string Name { get; set; }
        string SaveWebAppPath { get; set; }
        IWorkflowRule Clone(); 
        string AddressProperty { get; set; }
        string Scope { get; set; }
        /// <summary>
        /// OutgoingRuleType is a flag set: Address is 1 and Content is 2, so 3 means both.
        /// </summary>
        OutgoingRuleType RuleType { get; set; }
        Rule GetWorkflowRule();
        CodeExpression GetWorkflowExpression();
        void UpdateValues(IWorkflowRule source);
        bool AllowInsertingTag { get; set; }
    }
}
