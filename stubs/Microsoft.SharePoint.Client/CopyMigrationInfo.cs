// Stand-in for Microsoft.SharePoint.Client.CopyMigrationInfo (SharePoint CSOM, not served here):
// the handle of a SharePoint Online copy job. No member is called by the parts.
namespace Microsoft.SharePoint.Client
{
    public class CopyMigrationInfo
    {
    }
}
