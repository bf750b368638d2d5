/*
 * Numbers column value kinds: String is 0, Numeric is 1 and Date is 2.
 */
using System;

namespace LogicNP.EZNamespaceExtensions
{
	public enum ShellColumnDataType : int
	{
		String = 0,
		Numeric,
		Date
	}
}
