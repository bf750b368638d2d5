/*
 * COM-facing email automation service that hands every call except DmfApplication straight to the
 * IDmfOutlookAddIn given at construction, adding no logic of its own. Construction also
 * initialises the shared DMFApplication with that add-in, and DmfApplication later reads it back
 * through Current.
 */
using System;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Email;
using System.Diagnostics;
using System.Runtime.InteropServices;
using RallaVik.DMF.Extensibility.Office;

namespace RallaVik.DMF.Office.Extensibility.Outlook
{
	/// <summary>
	/// Implementation of IDmfEmailAutomationService
	/// </summary>
	[
		ComDefaultInterface(typeof(IDmfEmailAutomationService)),
		ClassInterface(ClassInterfaceType.None),
		ComVisible(true)
	]

	public class DmfEmailAutomationServiceClass : StandardOleMarshalObject, DmfEmailAutomationService
	{
		private readonly IDmfOutlookAddIn _addIn;

		public DmfEmailAutomationServiceClass(IDmfOutlookAddIn addIn)
		{
			Trace.WriteLine("Email Automation Service");
			_addIn = addIn;

			// Runs for each new instance, passing that instance's add-in to the static
			// DMFApplication.
			WPFExtensions.DMFApplication.Initialise(addIn);
		}

		/// <summary>
		/// Returning null gives the remoting lease an infinite lifetime, so the object is not
		/// released from under remote callers when a default lease would expire.
		/// </summary>
		public override object InitializeLifetimeService()
		{
			return null;
		}

		/// <summary>
		/// Explicit implementation: reachable only through the interface, not on a class-typed
		/// reference.
		/// </summary>
		IOutlookItemProperties IDmfEmailAutomationService.GetItemProperties(Object outlookItem)
		{
			return _addIn.GetItemProperties(outlookItem);
		}

		IOutlookItemSaveInfo IDmfEmailAutomationService.PrepareItemForSave(
			string entryId, string storeId, string fileName)
		{
			return _addIn.PrepareItemForSave(entryId, storeId, fileName);
		}

		public void SaveOutlookItemsAsync(string saveLocationUrl, string storeId, string[] itemEntryIds, bool showUploadDialog = true, RallaVik.DMF.Extensibility.IRemoteTaskCompletionSource tcs = null)
		{
			_addIn.SaveOutlookItemsAsync(saveLocationUrl, storeId, itemEntryIds, showUploadDialog, tcs);
		}

		public string GetManagedFilingTag(string path)
		{
			return _addIn.GetManagedFilingTag(path);
		}

		public IDmfApplication DmfApplication => WPFExtensions.DMFApplication.Current;
	}
}
