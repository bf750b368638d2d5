// Stand-in for Microsoft.SharePoint.Client.BaseType (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public enum BaseType
    {
        None = -1,
        GenericList = 0,
        DocumentLibrary = 1,
        Unused = 2,
        DiscussionBoard = 3,
        Survey = 4,
        Issue = 5
    }
}
