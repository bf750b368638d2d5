/*
 * Redeclares every inherited member with new under its own GUID, because a COM view of a .NET
 * interface lists only the members declared on that interface.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading.Tasks;

namespace RallaVik.DMF.Office.Extensibility
{
	[ComVisible(true), Guid("2FCB5E98-409D-46B2-B3B7-A058E7D626B8")]
	public interface IRemoteTaskCompletionSource : RallaVik.DMF.Extensibility.IRemoteTaskCompletionSource
	{
		new Task Task { get; }

		new void SetCanceled();
		new void SetException(Exception[] exception);
		new void SetResult(object result);
	}
}
