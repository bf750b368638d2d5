using System.Runtime.InteropServices;
using Microsoft.Office.Interop.Excel;


namespace RallaVik.DMF.Office.Extensibility.Excel
{
	/// <summary>
	/// Com Visible Interface for _DmfWorkbookAutomationService Events
	/// Exposed to com clients via source interface IDmfWorkbookAutomationServiceEvents
	/// </summary>
	[ComVisible(true), Guid("5A107FAA-AC5D-4036-99D6-F8A658D946C6"),
		InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface IDmfWorkbookAutomationServiceEvents
	{
		#region Event N: DMF Service
		/// <summary>
		/// DispIds are the contract with IDispatch event sinks. Renumbering them breaks existing
		/// subscribers.
		/// </summary>
		[DispId(1)]
		void WorkbookBeforeDmfSave(
			[In] Workbook wb,
			[In, Out] ref bool cancel);

		/// <summary>
		/// success is the value that the manager hands to the completion callback.
		/// </summary>
		[DispId(2)]
		void WorkbookAfterDmfSave(
			[In] Workbook wb,
			[In] bool success);

		#endregion

	} // interface IDmfWorkbookAutomationServiceEvents
}
