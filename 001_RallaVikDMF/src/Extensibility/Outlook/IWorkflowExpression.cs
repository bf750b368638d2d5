/*
 * COM-imported keyword condition on one mail property, with match type, case and whole-word
 * options and a Clone; InsertTagUtility reads Subject keywords as a regex.
 */
using System;

using System.Runtime.InteropServices;



namespace RallaVik.DMF.Extensibility.Outlook

{

	[ComImport]

	[Guid("CAD6B1F7-861C-4F97-9BBA-2CC937F73EB6")]

	public interface IWorkflowExpression

	{

		IExpressionProperty MailProperty { get; set; }



        bool CaseSensitive { get; set; }



        bool MatchEntireWord { get; set; }



        string Keywords { get; set; }



        RuleMatchType KeywordMatchType { get; set; }



		IWorkflowExpression Clone();

	}

}
