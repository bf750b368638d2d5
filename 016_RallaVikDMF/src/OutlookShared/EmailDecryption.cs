using System;
using DMFUtilities;
using Microsoft.Office.Interop.Outlook;

namespace RallaVik.DMF.OutlookShared
{
    /// <summary>S/MIME encrypted mails: recognised by their message class; decrypted by clearing the security flags.</summary>
    internal static class EmailDecryption
    {
        private const string PrSecurityFlags = "http://schemas.microsoft.com/mapi/proptag/0x6E010003";

        public static bool IsEncrypted(MailItem mailItem) =>
            mailItem?.MessageClass?.StartsWith("IPM.Note.SMIME", StringComparison.OrdinalIgnoreCase) == true;

        /// <summary>Removes the encryption of the mail as saved (the window, if any, is left open); false when that fails.</summary>
        public static bool TryDecryptMailItem(MailItem mailItem, Inspector inspector)
        {
            try
            {
                mailItem.PropertyAccessor.SetProperty(PrSecurityFlags, 0);
                mailItem.Save();
                return true;
            }
            catch (System.Exception ex)
            {
                Trace.WriteWarning($"Could not decrypt the mail '{mailItem?.Subject}': {ex.Message}");
                return false;
            }
        }
    }
}
