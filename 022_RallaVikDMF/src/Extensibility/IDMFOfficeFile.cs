/*
 * Exposes to COM a file object, a Hashtable of default properties, a flag that hides them, and an
 * IsUdnEnabled query.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using RallaVik.DMF.Extensibility.Profiling;

namespace RallaVik.DMF.Extensibility
{
	[Guid("BBC8AD7C-761B-419C-9406-7960AF2818B4"), ComVisible(true)]
	public interface IDMFOfficeFile
	{
		Hashtable DefaultProperties { get; set; }
		object File { get; }
		bool HideDefaultProperties { get; set; }

		bool IsUdnEnabled();
	}
}
