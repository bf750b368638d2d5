/*
 * Declares a COM-imported interface exposing a list's identifier, URL and parent web URL.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
	[ComImport]
	[Guid("70945072-7E40-4C9F-A4AC-8E2A7EEB9BAE")]
	public interface ISPList
	{
		Guid Id { get; }
		string ListUrl { get; }
		string ParentWebURL { get; }
	}
}
