using System.Runtime.InteropServices;

namespace RallaVik.DMF.Office.Extensibility.Excel
{
	/// <summary>
	/// Com Visible interface that exposes the _DmfWorkbookAutomationService's events.
	/// Required since we cannot define events on it
	/// So it becomes the Event Interface (for both sides: publisher and subscriber)
	/// </summary>
	[ComVisible(false)]
	[Guid("9948A971-39FC-400B-A038-746B19435D3E")]
	[ComEventInterface(typeof(IDmfWorkbookAutomationServiceEvents), typeof(IDmfWorkbookAutomationServiceEvents))]
	public interface
		IDmfWorkbookAutomationService_Events
	{
		/// <summary>
		/// Event names must match the source interface methods for COM event wiring to connect
		/// them.
		/// </summary>
		event DmfWorkbookAutomationEventHandler WorkbookBeforeDmfSave;
		event DmfWorkbookAutomationCompletedEventHandler WorkbookAfterDmfSave;
	} //interface IDmfWorkbookAutomationService_Events
}
