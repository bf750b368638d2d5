/*
 * COM-imported filing rule: keyword expressions, save path and web application path, name, scope,
 * rule type, and enabled and tag-insertion flags. It can yield a Windows Workflow Rule or
 * CodeExpression, copy another rule's values, and clone itself; InsertTagUtility uses only rules
 * with both flags set.
 */
using System;

using System.CodeDom;

using System.Collections.Generic;

using System.Runtime.InteropServices;

using System.Workflow.Activities.Rules;



namespace RallaVik.DMF.Extensibility.Outlook

{

	[ComImport]

	[Guid("4BF490EC-5162-4B7E-9287-13483CA425D8")]

    public interface IWorkflowRule

	{

		IList<IWorkflowExpression> Expressions { get; set; }



		bool RuleEnabled { get; set; }



		string SavePath { get; set; }



		string Name { get; set; }



		string AddressProperty { get; set; }



		string SaveWebAppPath { get; set; }



		string Scope { get; set; }



		OutgoingRuleType RuleType { get; set; }



		Rule GetWorkflowRule();



        CodeExpression GetWorkflowExpression();



        void UpdateValues(IWorkflowRule source);



		IWorkflowRule Clone();

        bool AllowInsertingTag { get; set; }

    }

}
