/*
 * Implements IEmailFilingMethods by writing a Trace information entry for each call and handing
 * the work to DMFOutlookCore or EmailFilingUtilities. AddAddendumAndSavedFlag resolves the Outlook
 * session, store ID and current user name once from the active explorer. It then, for each entry
 * ID, fetches the item, collects its email info, adds an addendum naming the uploader's
 * destination path, and sets the saved flag. A failure during setup aborts the whole call, while a
 * failure on one item is only logged.
 */
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Tracing;
using System.Linq;
using Microsoft.Office.Interop.Outlook;
using RallaVik.DMF.FileOperations;
using Application = Microsoft.Office.Interop.Outlook.Application;
using DMFOutlook = DMFOutlookCore;
using DmfUtilities = DMFUtilities;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.FileOperations;
using RallaVik.DMF.WPFExtensions.Interfaces;
using RallaVik.DMF.WPFExtensions.Models;
using Trace = DMFUtilities.Trace;

namespace RallaVik.DMF.OutlookShared
{
    public class ReflectionCalls : IEmailFilingMethods
    {
        public string InsertCorporateFilingTag(MailItem mailItem, TreeItemVM targetLocation)
        {
            Trace.WriteInformation("ReflectionCalls.InsertCorporateFilingTag Invoked");
            return EmailFilingUtilities.InsertCorporateFilingTag(mailItem, targetLocation);
        }

        public IDictionary<string, string> CollectEmailInfo(object outlookItem)
        {
            Trace.WriteInformation("ReflectionCalls.CollectEmailInfo Invoked");
            // A null result from CollectEmailInfo becomes an empty dictionary, so callers never
            // receive null.
            return DMFOutlook.clsOutlookExplorer.CollectEmailInfo(outlookItem, string.Empty, false, System.Array.Empty<string>())?.Values ?? new Dictionary<string, string>();
        }

        public string GetFormattedFilenameFromItem(object outlookItem)
        {
            Trace.WriteInformation("ReflectionCalls.GetFormattedFilenameFromItem Invoked");
            return DMFOutlook.clsOutlook.GetFormattedFilenameFromItem(outlookItem, false);
        }
        
        public void AddAddendumAndSavedFlag(IList<string> entryIds, ListFileUploader listFileUploader)
        {
            Trace.WriteInformation("ReflectionCalls.AddAddendumAndSavedFlag Invoked");

            // An empty list returns before any Outlook COM object is created or touched.
            if (!entryIds.Any())
            {
                return;
            }

            Application outlookApp;
            NameSpace session;
            string storeId;
            string userName;

            try
            {
                // Falls back to starting a new Outlook application when no shared instance is set.
                outlookApp = DMFApplication.OutlookApp ?? new ApplicationClass();
                var explorer = outlookApp.ActiveExplorer();
                session = explorer.Application.GetNamespace("MAPI");
                // Every entry ID is later looked up in this one store, the store of the explorer's
                // current folder.
                storeId = explorer.CurrentFolder.StoreID;
                userName = explorer.Session.CurrentUser.Name;
            }
            catch (System.Exception e)
            {
                Trace.WriteError($"Failed uploading dragged files from Outlook to DMF {e}");
                return;
            }

            foreach (var entryId in entryIds)
            {
                try
                {
                    // Every item gets the destination of the first uploaded file, or null when
                    // UploadFileInfos is null or empty.
                    var itemFromId = DMFOutlook.Utils.GetItemFromId(session, entryId, storeId);

                    // Collect the email info
                    var emailInfo = DMFOutlook.clsOutlookExplorer.CollectEmailInfo(itemFromId, userName, true, null);

                    // Add Addendum to item
                    DMFOutlook.clsOutlook.AddAddendum(itemFromId, listFileUploader.DestinationPath, emailInfo.Values);

                    // Add the Saved Flag to email item
                    DMFOutlook.clsOutlookExplorer.AddSavedToSharePointFlag(
                        outlookApp, 
                        itemFromId, 
                        DmfUtilities.RulesProvider.None,
                        listFileUploader.UploadFileInfos?.FirstOrDefault()?.DestinationFilePath);
                }
                catch (System.Exception e)
                {
                    // Logging and continuing lets the remaining entry IDs still be processed after
                    // one item fails.
                    Trace.WriteWarning(e.ToString());
                }                    
            } 
        }
    }
}
