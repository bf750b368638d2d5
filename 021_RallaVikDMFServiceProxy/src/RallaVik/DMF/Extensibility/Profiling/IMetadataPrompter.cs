/*
 * Declares a COM-imported interface giving a metadata prompter's destination server, source server
 * and list.
 */
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Profiling
{
	[ComImport]
	[Guid("07F31236-FA41-4D96-8AFC-36E7A1B2F0F4")]
	public interface IMetadataPrompter
	{
		IServer DestinationServer { get; }

		ISPList List { get; }

		IServer SourceServer { get; }
	}
}
