/*
 * Files email through the add-in's explorer code. It logs the item's subject and entry ID, then
 * takes the session user's name and the explorer wrapper from the add-in. It then awaits
 * SaveEmailObjectsAsync with the caller's uploader, rule options and flags, and logs again once
 * that call finishes.
 */
using DMFUtilities;
using DMFOutlookCore;
using System;
using Exception = System.Exception;
using System.Collections.Generic;
using System.Threading.Tasks;
using Outlook = Microsoft.Office.Interop.Outlook;
using RallaVik.DMF.OutlookShared.OutlookAddin.Intl;
using OutlookCore;
using DMFOutlookCore.EventArgs;



namespace RallaVik.DMF.OutlookShared
{
    public partial class EmailFilingJob
    {
        public async Task SaveEmailAsync(dynamic item, EmailListFileUploader emailUploader, EmailRulesOptions emailRulesOptions, bool isAutomaticFiling, bool showUploadDialog, Dictionary<string, string> ruleProperties)
        {
            // Both values only tag the start and end trace lines; the item itself is never passed
            // to the save call.
            string entryId = item.Subject;
            string conversationId = item.EntryID;

            Trace.WriteInformation("SaveEmailAsync: '" + entryId + "'-'" + conversationId + "'");

            var internalUserAddress = _addIn.Application.ActiveExplorer().Session.CurrentUser.Name;

            var clsOutlook = this._addIn.GetClsOutlookExplorer();

            var result = await _addIn.ExplorerCode.SaveEmailObjectsAsync(emailUploader, clsOutlook, internalUserAddress, isAutomaticFiling, emailRulesOptions, showUploadDialog, ruleProperties);

            Trace.WriteInformation("SaveEmailAsync done: '" + entryId + "'-'" + conversationId + "'");
        }
    }

}
