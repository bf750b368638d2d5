/*
 * Hidden flags enum of what an outgoing rule tests: the address, the content, or neither.
 */
using System;

using System.Runtime.InteropServices;



namespace RallaVik.DMF.Extensibility.Outlook

{

	[Guid("C2BEC841-2D4D-4579-B8A8-1C7F75FF677C")]

	[TypeLibType(TypeLibTypeFlags.FHidden)]

	[Flags]

	public enum OutgoingRuleType

	{

		None = 0,



		Address = 1,



		Content = 2

    }

}
