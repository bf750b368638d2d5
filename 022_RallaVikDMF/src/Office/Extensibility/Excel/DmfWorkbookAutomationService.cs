using System.Runtime.InteropServices;

namespace RallaVik.DMF.Office.Extensibility.Excel
{
	/// <summary>
	/// The coclass interface of DmfWorkbookAutomationServiceClass: its default interface and its events.
	/// </summary>
	[ComVisible(true)]
	public interface DmfWorkbookAutomationService : IDmfWorkbookAutomationService, IDmfWorkbookAutomationService_Events
	{
	}
}
