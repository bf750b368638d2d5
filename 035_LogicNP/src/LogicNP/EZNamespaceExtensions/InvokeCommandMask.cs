using System;

namespace LogicNP.EZNamespaceExtensions
{
	/// <summary>
	/// CMIC_MASK_PTINVOKE (0x20000000) and CMIC_MASK_CONTROL_DOWN (0x40000000) use distinct bits, so a set bit tells
	/// these two apart.
	/// </summary>
	[Flags]
	public enum InvokeCommandMask
	{
		NONE = 0,
		CMIC_MASK_HOTKEY = 0x00000020,
		CMIC_MASK_ICON = 0x00000010,
		CMIC_MASK_FLAG_NO_UI = 0x00000400,
		CMIC_MASK_UNICODE = 0x00004000,
		CMIC_MASK_NO_CONSOLE = 0x00008000,
		CMIC_MASK_ASYNCOK = 0x00100000,
		CMIC_MASK_PTINVOKE = 0x20000000,
		CMIC_MASK_SHIFT_DOWN = 0x10000000,
		CMIC_MASK_CONTROL_DOWN = 0x40000000
	}
}
