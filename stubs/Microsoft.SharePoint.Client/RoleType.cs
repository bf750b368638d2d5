// Stand-in for Microsoft.SharePoint.Client.RoleType (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public enum RoleType
    {
        None = 0,
        Guest = 1,
        Reader = 2,
        Contributor = 3,
        WebDesigner = 4,
        Administrator = 5,
        Editor = 6
    }
}
