/*
 * Numbers drive kinds 0 to 6 in declaration order, so reordering them changes their values.
 */
namespace LogicNP.EZNamespaceExtensions
{
	public enum DriveType : int
	{
		Unknown = 0,
		NotRootDirectory,
		Removable,
		Fixed,
		Remote,
		CDROM,
		RAMDisk
	}
}
