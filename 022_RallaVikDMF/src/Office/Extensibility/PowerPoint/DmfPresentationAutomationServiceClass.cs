/*
 * Exposes PowerPoint open, save and insert operations to COM clients by wrapping a manager that
 * the service creates and owns. All three async save methods funnel into the private
 * ShowSaveAsDialogAsync. It raises PresentationBeforeDmfSave so a subscriber can veto, then awaits
 * the manager's SaveFileAsync with a callback that raises PresentationAfterDmfSave. The public
 * methods return void and hand the finished task, with the caller's tcs, to
 * TaskUtility.RemoteTaskContinuation. The Obsolete synchronous members only throw.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.PowerPoint;
using RallaVik.DMF.Extensibility.Office;

namespace RallaVik.DMF.Office.Extensibility.PowerPoint
{
	/// <summary>
	/// Implementation of _DmfPresentationAutomationService
	/// </summary>
	[
		ComSourceInterfaces(typeof(IDmfPresentationAutomationServiceEvents)),
		ComDefaultInterface(typeof(IDmfPresentationAutomationService)),
		ClassInterface(ClassInterfaceType.None),
		ComVisible(true)
	]

	public class DmfPresentationAutomationServiceClass : StandardOleMarshalObject,
		DmfPresentationAutomationService, IDmfPresentationAutomationService_Events, IDisposable
	{
		private readonly IDmfPowerPointManager _DmfPowerPoint;

		/// <summary>
		/// Handlers receive the active presentation and one shared cancel flag by ref, so when
		/// several handlers are attached the last value written decides; true stops the save.
		/// </summary>
		public event DmfPresentationAutomationEventHandler PresentationBeforeDmfSave;
		public event DmfPresentationAutomationCompletedEventHandler PresentationAfterDmfSave;

		public DmfPresentationAutomationServiceClass(Application application)
		{
			_DmfPowerPoint = new DmfPowerPointManager(application);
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

			if (PresentationBeforeDmfSave != null)
				PresentationBeforeDmfSave(_DmfPowerPoint.Application.ActivePresentation, ref cancel);

			// A veto returns false before the manager is called, so PresentationAfterDmfSave is
			// not raised for a cancelled save.
			if (cancel)
				return false;

			Action<bool> saveCompleteAction = (success) =>
			{
				// ActivePresentation is read when the manager invokes this callback, not when the
				// save began, so the event reports whichever presentation is active at that
				// moment.
				if (PresentationAfterDmfSave != null)
					PresentationAfterDmfSave(_DmfPowerPoint.Application.ActivePresentation, success);
			};

			return await _DmfPowerPoint.SaveFileAsync(properties, path, suppressProfiling, isRecentLocation, saveCompleteAction, hideProperties);
		}

		public bool ShowOpenDialog()
		{
			return _DmfPowerPoint.OpenFile();
		}

		public bool ShowOpenDialogWithLocation(Uri location, bool isRecentLocation = false)
		{
			return _DmfPowerPoint.OpenFile(location, isRecentLocation);
		}

		public void ShowInsertDialog()
		{
			_DmfPowerPoint.InsertPicture();
		}

		/// <summary>
		/// Returns the static DMFApplication.Current, so every service instance sees the same
		/// value.
		/// </summary>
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
				if (disposing && this._DmfPowerPoint != null)
					this._DmfPowerPoint.Dispose();
			}
			catch (Exception x)
			{
				DMFUtilities.Trace.WriteError(x);
			}
		}

		#endregion IDisposable Members
	}
}
