/*
 * Gives thumbnail options distinct bits from 0x4 to 0x400; none of them is zero.
 */
namespace LogicNP.EZNamespaceExtensions
{
	public enum ThumbnailSettings
	{
		UseAspectRatio = 0x00000004,
		Offline = 0x00000008,
		UseSize = 0x00000040,
		HighQuality = 0x00000200,
		Refresh = 0x00000400,
	}
}
