/*
 * Holds display name bits that can be combined; Normal is zero, meaning no bit is set.
 */
using System;

namespace LogicNP.EZNamespaceExtensions
{
	[Flags]
	public enum DisplayNameFlags : int
	{
		Normal = 0,
		InFolder = 1,
		ForEditing = 4096,
		ForAddressBar = 16384,
		ForParsing = 32768,
	}
}
