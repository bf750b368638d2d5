/*
 * Holds one moderation status paired with the text shown for it, so a list of these can back an
 * approval-status choice in the interface.
 */
using Microsoft.SharePoint.Client;

namespace RallaVik.DMF.CommandExtensions.ContentApproval.Internal
{
    public class DocumentStatus
    {
        public DocumentStatus(ModerationStatus moderationStatus, string displayText)
        {
            ModerationStatus = moderationStatus;
            DisplayText = displayText;
        }

        public ModerationStatus ModerationStatus { get; set; }

        public string DisplayText { get; set; }
    }
}
