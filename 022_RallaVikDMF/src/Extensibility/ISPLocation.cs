using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
	/// <summary>
	///     Read only access to the commonly required info from the current SPLocation
	/// </summary>
	[ComVisible(true), Guid("03613594-14B8-44F9-9D93-087CB7B2BB2F")]
	public interface ISPLocation
	{
		/// <summary>
		/// A read-only view of a location; callers cannot change it through this interface.
		/// </summary>
		string FileName { get; }

		string FilePath { get; }

		string ListPath { get; }

		Guid ListId { get; }

		string ListTitle { get; }

		string WebUrl { get; }
	}
}
