/*
 * Given to IMetadataProvider: the file, a settable location and a settable Cancel flag.
 */
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Profiling
{
	[Guid("76242067-C8CD-4D23-80B8-01F332B1426D"), ComVisible(true)]
	public interface IOfficeFileSave
	{
		bool Cancel { get; set; }
		IDMFOfficeFile OfficeFile { get; }
		ISPLocation Location { get; set; }
	}
}
