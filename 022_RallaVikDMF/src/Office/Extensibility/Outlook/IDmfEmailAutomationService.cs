/*
 * COM contract that Outlook clients call on DmfEmailAutomationServiceClass; its members mirror
 * IDmfOutlookAddIn, plus DmfApplication.
 */
using System.Runtime.InteropServices;
using RallaVik.DMF.Extensibility.Email;
using RallaVik.DMF.Extensibility.Office;

namespace RallaVik.DMF.Office.Extensibility.Outlook
{
	/// <summary>
	/// Provides com visible methods to client Outlook Addin
	/// </summary>
	[ComVisible(true), Guid("ec137392-c68c-4a75-af14-85e84238e159")]
	public interface IDmfEmailAutomationService
	{
		IOutlookItemProperties GetItemProperties(object outlookItem);
		IOutlookItemSaveInfo PrepareItemForSave(string entryId, string storeId, string fileName);
		/// <summary>
		/// tcs is fully qualified because inside this namespace the bare name would bind to the
		/// Office.Extensibility interface of the same name.
		/// </summary>
		void SaveOutlookItemsAsync(string saveLocationUrl, string storeId, string[] itemEntryIds, bool showUploadDialog = true, RallaVik.DMF.Extensibility.IRemoteTaskCompletionSource tcs = null);
		IDmfApplication DmfApplication { get; }
		string GetManagedFilingTag(string path);
	}
}
