/*
 * COM contract that client add-ins use to drive Excel open, insert and save through
 * DmfWorkbookAutomationServiceClass. The file also holds the two delegate types behind that
 * class's before-save and after-save events. Save members come in Obsolete synchronous forms and
 * in void async forms that report through an optional tcs.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Runtime.InteropServices;
using RallaVik.DMF.Extensibility.Office;
using Microsoft.Office.Interop.Excel;

namespace RallaVik.DMF.Office.Extensibility.Excel
{
	[ComVisible(false), Guid("90b5cc2d-0987-4832-820c-6ac9085d8adb")]
	public delegate void DmfWorkbookAutomationCompletedEventHandler(Workbook wb, bool success);

	/// <summary>
	/// cancel is passed by ref so a handler can set it to true and stop the save.
	/// </summary>
	[ComVisible(false), Guid("dd162478-78ca-45fe-a8dc-07c99e7ffffd")]
	public delegate void DmfWorkbookAutomationEventHandler(Workbook wb, ref bool cancel);

	/// <summary>
	/// Provides com visible methods to client VSTO Addin
	/// </summary>
	[ComVisible(true), Guid("BBE1C1AA-AE44-4816-AA68-FE8E3726A68B")]
	public interface IDmfWorkbookAutomationService
	{
		#region Open, Save and Save As
		[Obsolete, EditorBrowsable(EditorBrowsableState.Never)]
		bool ShowSaveAsDialog();
		bool ShowOpenDialog();
		bool ShowOpenDialogWithLocation(Uri location, bool isRecentLocation = false);
		void ShowInsertDialog();

		[Obsolete, EditorBrowsable(EditorBrowsableState.Never)]
		bool SaveAs([In] ref Hashtable properties, string path = null, bool suppressProfiling = false, bool isRecentLocation = false);

		[Obsolete, EditorBrowsable(EditorBrowsableState.Never)]
		bool SaveAsWithProperties(
							[In] ref Hashtable properties,
							[In] string path = null,
							[In] bool isRecentLocation = false,
							[In] bool hideProperties = false);

		/// <summary>
		/// Returns without waiting; the implementation hands the save's outcome to tcs.
		/// </summary>
		void ShowSaveAsDialogAsync(IRemoteTaskCompletionSource tcs = null);

		void SaveAsAsync(
									[In] ref Hashtable properties,
									string path = null,
									bool suppressProfiling = false,
									bool isRecentLocation = false,
									IRemoteTaskCompletionSource tcs = null);

		void SaveAsWithPropertiesAsync(
									[In] ref Hashtable properties,
									[In] string path = null,
									[In] bool isRecentLocation = false,
									[In] bool hideProperties = false,
									IRemoteTaskCompletionSource tcs = null);
		#endregion

		IDmfApplication DmfApplication { get; }

	}
}
