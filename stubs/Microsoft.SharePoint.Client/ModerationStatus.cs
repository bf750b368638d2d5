// Stand-in for Microsoft.SharePoint.Client.ModerationStatus (SharePoint CSOM, not served here): the values of _ModerationStatus.
namespace Microsoft.SharePoint.Client
{
    public enum ModerationStatus
    {
        Approved = 0,
        Rejected = 1,
        Pending = 2,
        Draft = 3,
        Scheduled = 4
    }
}
