/*
 * COM-facing entry into an Outlook add-in. It hands out the Outlook Application, reads an item's
 * properties, prepares and saves items by entry and store ID, and returns a filing tag for a path.
 */
using System.Runtime.InteropServices;
using msol = Microsoft.Office.Interop.Outlook;

namespace RallaVik.DMF.Extensibility.Email
{
    [ComVisible(true), Guid("459B114F-109E-4670-A553-B0761CA11D68")]
    public interface IDmfOutlookAddIn
    {
        msol.Application Application { get; }

        IOutlookItemProperties GetItemProperties(object outlookItem);

        IOutlookItemSaveInfo PrepareItemForSave(string entryId, string storeId, string fileName);

        void SaveOutlookItemsAsync(string saveLocationUrl, string storeId, string[] itemEntryIds, bool showUploadDialog = true, IRemoteTaskCompletionSource tcs = null);

        string GetManagedFilingTag(string path);
    }
}
