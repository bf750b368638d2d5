/*
 * Holds context menu query bits in the low word, plus ForFileMenu at 0x10000.
 */
using System;

namespace LogicNP.EZNamespaceExtensions
{
	// Flags
	[Flags]
	public enum QueryContextMenuFlags : int
	{
		Normal = 0x00000,
		DefaultOnly = 0x00001,
		VerbsOnly = 0x00002,
		Explore = 0x00004,
		NoVerbs = 0x00008,
		CanRename = 0x00010,
		NoDefault = 0x00020,
		IncludeStatic = 0x00040,
		ForFileMenu = 0x10000,
		/// <summary>
		/// Reserved covers the upper 16 bits, including ForFileMenu's bit; unchecked lets the cast
		/// wrap.
		/// </summary>
		Reserved = unchecked((int)0xFFFF0000),
	}
}
