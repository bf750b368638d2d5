/*
 * COM-visible contract for the Outlook add-in. DmfEmailAutomationServiceClass forwards four of its
 * calls to these members unchanged, and SaveOutlookItemsAsync also takes an optional remote task
 * source.
 */
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Email
{
	/// <summary>
	/// Provides com visible methods of the Outlook Addin
	/// </summary>
	[ComVisible(true), Guid("459B114F-109E-4670-A553-B0761CA11D68")]
	public interface IDmfOutlookAddIn
	{
		IOutlookItemProperties GetItemProperties(object outlookItem);

		IOutlookItemSaveInfo PrepareItemForSave(string entryId, string storeId, string fileName);

		void SaveOutlookItemsAsync(string saveLocationUrl, string storeId, string[] itemEntryIds, bool showUploadDialog = true, IRemoteTaskCompletionSource tcs = null);
		string GetManagedFilingTag(string path);
	}
}
