/*
 * Exposes Excel open, save and insert operations to COM clients by wrapping a manager that the
 * service creates and owns. All three async save methods funnel into the private
 * ShowSaveAsDialogAsync. It raises WorkbookBeforeDmfSave so a subscriber can veto, then awaits the
 * manager's SaveFileAsync with a callback that raises WorkbookAfterDmfSave. The public methods
 * return void and hand the finished task, with the caller's tcs, to
 * TaskUtility.RemoteTaskContinuation. The Obsolete synchronous members only throw.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.InteropServices;
using RallaVik.DMF.Extensibility.Office;
using Microsoft.Office.Interop.Excel;

namespace RallaVik.DMF.Office.Extensibility.Excel
{
	/// <summary>
	/// Implementation of _DmfWorkbookAutomationService
	/// </summary>
	[
		ComSourceInterfaces(typeof(IDmfWorkbookAutomationServiceEvents)),
		ComDefaultInterface(typeof(IDmfWorkbookAutomationService)),
		ClassInterface(ClassInterfaceType.None),
		ComVisible(true)
	]

	public class DmfWorkbookAutomationServiceClass : StandardOleMarshalObject,
		DmfWorkbookAutomationService, IDmfWorkbookAutomationService_Events, IDisposable
	{
		private readonly IDmfExcelManager _DmfExcel;

		/// <summary>
		/// Handlers receive the active workbook and one shared cancel flag by ref, so when several
		/// handlers are attached the last value written decides; true stops the save.
		/// </summary>
		public event DmfWorkbookAutomationEventHandler WorkbookBeforeDmfSave;
		public event DmfWorkbookAutomationCompletedEventHandler WorkbookAfterDmfSave;

		public DmfWorkbookAutomationServiceClass(Application application)
		{
			_DmfExcel = new DmfExcelManager(application);
		}

		[Obsolete, EditorBrowsable(EditorBrowsableState.Never)]
		public bool ShowSaveAsDialog()
		{
			throw new NotImplementedException("ShowSaveAsDialog is obsolete. Use ShowSaveAsDialogAsync.");
		}

		[Obsolete, EditorBrowsable(EditorBrowsableState.Never)]
		public bool SaveAs(ref Hashtable properties, string path = null, bool suppressProfiling = false, bool isRecentLocation = false)
		{
			throw new NotImplementedException("SaveAs is obsolete. Use SaveAsAsync.");
		}

		[Obsolete, EditorBrowsable(EditorBrowsableState.Never)]
		public bool SaveAsWithProperties(ref Hashtable properties, string path = null, bool isRecentLocation = false, bool hideProperties = false)
		{
			throw new NotImplementedException("SaveAsWithProperties is obsolete. Use SaveAsWithPropertiesAsync.");
		}

		/// <summary>
		/// Here tcs binds to the Office.Extensibility interface of that name, which extends the
		/// Extensibility one.
		/// </summary>
		public void ShowSaveAsDialogAsync(IRemoteTaskCompletionSource tcs = null)
		{
			// The cast picks the private Hashtable overload, since a bare null would be ambiguous
			// between the two single-argument overloads. ContinueWith runs on success, fault or
			// cancellation alike, and tcs is passed on even when null.
			ShowSaveAsDialogAsync((Hashtable)null).ContinueWith(task =>
				TaskUtility.RemoteTaskContinuation(task, tcs));
		}

		public void SaveAsAsync(ref Hashtable properties, string path = null, bool suppressProfiling = false, bool isRecentLocation = false, IRemoteTaskCompletionSource tcs = null)
		{
			ShowSaveAsDialogAsync(properties, path, suppressProfiling, isRecentLocation).ContinueWith(task =>
				TaskUtility.RemoteTaskContinuation(task, tcs));
		}

		public void SaveAsWithPropertiesAsync(ref Hashtable properties, string path = null, bool isRecentLocation = false, bool hideProperties = false, IRemoteTaskCompletionSource tcs = null)
		{
			ShowSaveAsDialogAsync(properties, path, false, isRecentLocation, hideProperties).ContinueWith(task =>
				TaskUtility.RemoteTaskContinuation(task, tcs));
		}

		private async System.Threading.Tasks.Task<bool> ShowSaveAsDialogAsync(Hashtable properties, string path = null, bool suppressProfiling = false, bool isRecentLocation = false, bool hideProperties = false)
		{
			bool cancel = false;

			if (WorkbookBeforeDmfSave != null)
				WorkbookBeforeDmfSave(_DmfExcel.Application.ActiveWorkbook, ref cancel);

			// A veto returns false before the manager is called, so WorkbookAfterDmfSave is not
			// raised for a cancelled save.
			if (cancel)
				return false;

			Action<bool> saveCompleteAction = (success) =>
			{
				// ActiveWorkbook is read when the manager invokes this callback, not when the save
				// began, so the event reports whichever workbook is active at that moment.
				if (WorkbookAfterDmfSave != null)
					WorkbookAfterDmfSave(_DmfExcel.Application.ActiveWorkbook, success);
			};

			return await _DmfExcel.SaveFileAsync(properties, path, suppressProfiling, isRecentLocation, saveCompleteAction, hideProperties);
		}

		public bool ShowOpenDialog()
		{
			return _DmfExcel.OpenFile();
		}

		public bool ShowOpenDialogWithLocation(Uri location, bool isRecentLocation = false)
		{
			return _DmfExcel.OpenFile(location, isRecentLocation);
		}

		public void ShowInsertDialog()
		{
			_DmfExcel.InsertPicture();
		}

		public IDmfApplication DmfApplication => WPFExtensions.DMFApplication.Current;

		#region IDisposable Members
		public void Dispose()
		{
			Dispose(true);
		}

		protected virtual void Dispose(bool disposing)
		{
			try
			{
				// Errors from the manager's Dispose are logged rather than rethrown.
				if (disposing && this._DmfExcel != null)
					this._DmfExcel.Dispose();
			}
			catch (Exception x)
			{
				DMFUtilities.Trace.WriteError(x);
			}
		}

		#endregion IDisposable Members
	}
}
