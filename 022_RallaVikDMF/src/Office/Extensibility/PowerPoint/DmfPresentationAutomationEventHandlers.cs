/*
 * Delegates for the presentation service's save events: the ref cancel flag lets a before-save
 * handler veto, and success reports the finished save.
 */
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.PowerPoint;

namespace RallaVik.DMF.Office.Extensibility.PowerPoint
{
	[ComVisible(false), Guid("F691B127-7D3A-4ECA-B7AC-0D7ED9086ABC")]
	public delegate void DmfPresentationAutomationCompletedEventHandler(Presentation pres, bool success);

	[ComVisible(false), Guid("7987C255-4E62-46BD-A44E-648020C6AF48")]
	public delegate void DmfPresentationAutomationEventHandler(Presentation pres, ref bool cancel);
}
