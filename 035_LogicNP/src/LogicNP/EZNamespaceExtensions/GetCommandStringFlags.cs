/*
 * Holds GetCommandString request bits; GCS_VERB is zero, so it means none of the other bits is
 * set.
 */
using System;

namespace LogicNP.EZNamespaceExtensions
{
	[Flags]
	public enum GetCommandStringFlags : int
	{
		GCS_VERB = 0x00000000,
		GCS_HELPTEXT = 0x00000001,
		GCS_VALIDATE = 0x00000002,
		GCS_UNICODE = 0x00000004
	}
}
