/*
 * Lists the possible outcomes of a send: save, skip saving, process the outgoing rule, or cancel.
 */
namespace RallaVik.DMF.OutlookShared
{
    public enum SaveOnSendOperation
    {
        Save = 0,
        DontSave,
        ProcessOutgoingRule,
        Cancel
    }
}
