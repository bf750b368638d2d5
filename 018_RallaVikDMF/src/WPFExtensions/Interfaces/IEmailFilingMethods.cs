/*
 * Groups the Outlook-specific steps of filing an email. These are tagging a mail item for a target
 * location, collecting its details and file name, and marking entries by id after upload through
 * the given uploader.
 */
using System.Collections.Generic;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions.Interfaces
{
    public interface IEmailFilingMethods
    {
        string InsertCorporateFilingTag(Microsoft.Office.Interop.Outlook.MailItem mailItem, TreeItemVM targetLocation);

        IDictionary<string, string> CollectEmailInfo(object outlookItem);

        string GetFormattedFilenameFromItem(object outlookItem);

        void AddAddendumAndSavedFlag(IList<string> entryIds, RallaVik.DMF.FileOperations.ListFileUploader listFileUploader);
    }
}
