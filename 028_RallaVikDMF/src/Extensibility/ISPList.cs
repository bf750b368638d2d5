/*
 * Declares a COM-visible, read-only view of a list: its identity, owning web and URLs, versioning,
 * moderation and checkout flags, its field collection, and a lookup from a field's display name to
 * its internal name.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
	[Guid("70945072-7E40-4C9F-A4AC-8E2A7EEB9BAE")]
	[ComVisible(true)]
	public interface ISPList
	{
		bool EnableMinorVersion { get; }
		bool EnableModeration { get; }
		bool EnableVersioning { get; }
		string GetInternalFieldName(string displayName);
		Guid Id { get; }
		bool IsPictureLibrary { get; }
		string ListUrl { get; }
		string Name { get; }
		string ParentWebURL { get; }
		bool RequireCheckout { get; }
		string Title { get; }
		Guid webID { get; }
		string WebServerRelativeURL { get; }
		ISPFieldCollection Fields { get; }
	}//End Interface
}//End Namespace
