/*
 * COM-visible callback that receives an IOfficeFileSave describing a file save.
 */
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Profiling
{
	[Guid("2A5EAF29-FBB9-4497-BBB7-F1D106BEA77A"), ComVisible(true)]
	public interface IMetadataProvider
	{
		void OnOfficeFileSave(IOfficeFileSave fileSave);
	}
}
