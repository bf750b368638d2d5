/*
 * Hidden enum for how keywords match: all, any, none, or as a regular expression.
 */
using System;

using System.Runtime.InteropServices;



namespace RallaVik.DMF.Extensibility.Outlook

{

	[Guid("C26D3622-4D1D-48E0-96CC-1A562151293B")]

	[TypeLibType(TypeLibTypeFlags.FHidden)]

	[Flags]

	public enum RuleMatchType

	{

		All = 0,



		Any = 1,



		None = 2,



		Regex = 3

    }

}
