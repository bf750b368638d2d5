/*
 * Ten attachment-saving choices numbered 1 to 10, so 0 matches none; AskForce and AutoForce are
 * separate values from Ask and Auto.
 */
namespace RallaVik.DMF.ServiceTypes
{
    public enum SaveAttachmentsOption
    {
        SaveCompleteMessage = 1,
        SaveBodyAndAttachmentsSeparately = 2,
        PromptSaveAttachmentsDialog = 3,
        SaveCompleteMessageAndAttachmentsSeparately = 4,
        SaveAttachmentsOnly = 5,
        Never = 6,
        Ask = 7,
        Auto = 8,
        AskForce = 9,
        AutoForce = 10,
    }
}
