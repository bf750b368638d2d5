/*
 * Rule target holding Location and WebAppUrl; MailUtility reports a non-empty Location as the
 * match.
 */
using System;

using System.Runtime.InteropServices;



namespace RallaVik.DMF.Extensibility.Outlook

{

	[ComImport]

	[Guid("EFA1AF52-3739-486A-85C8-99B062A2EC97")]

	public interface IWorkflowRuleItem

	{

		string Location { get; set; }



        string WebAppUrl { get; set; }

	}

}
