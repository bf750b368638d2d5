/*
 * Asks the user whether to continue when a selection contains files checked out by someone. Each
 * SPFileItem, or the one wrapped by a SlimListItem, is refreshed and recorded if it has a checkout
 * user and is not on hold, and collection stops at two. One recorded file gets a message naming
 * it, and its user unless that is the current user; two get a general selection message. Any other
 * item type or failure ends in a logged warning and a true result.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using DMFUtilities;
using RallaVik.DMF.Types;

namespace RallaVik.DMF.WPFExtensions.FileOperations;

public class CheckedOutFileHelper
{
    /// <summary>
    /// Copies the checkout details out of a refreshed item for building the prompt.
    /// </summary>
    private struct CheckedOutFileInfo
    {
        public string FileName;
        public bool CheckedOut;
        public bool CheckedOutToCurrentUser;
        public string CheckedOutUser;

        internal CheckedOutFileInfo(SPFileItem item)
        {
            FileName = item.FileName;
            // Any status other than empty or "None" counts as checked out.
            CheckedOut = !string.IsNullOrEmpty(item.CheckedOutStatus) && item.CheckedOutStatus != "None";
            CheckedOutToCurrentUser = item.CheckedOutToMe;
            CheckedOutUser = item.CheckedOutUser;
        }
    }

    public static bool PromptConfirmCheckedOutItems(string caption, List<FileListItem> items)
    {
        try
        {
            // A null or empty selection needs no confirmation.
            if (items == null || items.Count <= 0) return true;

            var checkedOutFileInfos = new List<CheckedOutFileInfo>();

            foreach (var item in items)
            {
                // Checked at the top of each pass, so the loop ends once two files are recorded;
                // the dialogs only tell one file apart from several.
                if (checkedOutFileInfos.Count > 1) break;

                if (item is SlimListItem slimItem && slimItem.ActualItem is SPFileItem slimSpItem)
                {
                    slimSpItem.Refresh();

                    // A missing CheckedOutUser counts as not checked out, and items on hold are
                    // never reported.
                    if (string.IsNullOrEmpty(slimSpItem.CheckedOutUser) || slimSpItem.IsOnHold) continue;

                    var checkedOutFileInfo = new CheckedOutFileInfo(slimSpItem);

                    checkedOutFileInfos.Add(checkedOutFileInfo);
                }
                else
                {
                    if (item is SPFileItem spItem)
                    {
                        spItem.Refresh();

                        if (string.IsNullOrEmpty(spItem.CheckedOutUser) || spItem.IsOnHold) continue;

                        var checkedOutFileInfo = new CheckedOutFileInfo(spItem);

                        checkedOutFileInfos.Add(checkedOutFileInfo);
                    }
                    else
                    {
                        // The catch below turns this into a true result without any prompt, even
                        // if earlier items were already found checked out.
                        throw new NotImplementedException("Checkout is not supported for this item type.");
                    }
                }
            }

            if (checkedOutFileInfos.Count == 0)
            {
                return true;
            }

            var result = DialogResult.None;
            if (checkedOutFileInfos.Count == 1)
            {
                // A file checked out to the current user gets a message without a user name;
                // otherwise the other user's name is included.
                if (checkedOutFileInfos[0].CheckedOutToCurrentUser)
                    result = MessageBox.Show(
                        DMFLanguageCentre._CheckedOutToCurrentUserNotLatestVersion(checkedOutFileInfos[0].FileName) +
                        Environment.NewLine + Environment.NewLine + DMFLanguageCentre._DoYouWantToContinue(), caption,
                        MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation);
                else
                    result = MessageBox.Show(
                        DMFLanguageCentre._CheckedOutToOtherUserNotLatestVersion(checkedOutFileInfos[0].FileName,
                            checkedOutFileInfos[0].CheckedOutUser) + Environment.NewLine + Environment.NewLine +
                        DMFLanguageCentre._DoYouWantToContinue(), caption, MessageBoxButtons.YesNo,
                        MessageBoxIcon.Exclamation);
            }
            else
            {
                result = MessageBox.Show(
                    DMFLanguageCentre._SelectionContainsCheckedOutFiles() + Environment.NewLine + Environment.NewLine +
                    DMFLanguageCentre._DoYouWantToContinue(), caption, MessageBoxButtons.YesNo,
                    MessageBoxIcon.Exclamation);
            }

            // Only Yes lets the operation continue.
            return result == DialogResult.Yes;
        }
        catch (Exception ex)
        {
            Trace.WriteWarning("Confirmation of the use of checked out items threw an exception. " + ex);
            return true;
        }
    }

}
