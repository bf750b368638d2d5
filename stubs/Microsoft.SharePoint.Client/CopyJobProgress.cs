// Stand-in for Microsoft.SharePoint.Client.CopyJobProgress (SharePoint CSOM, not served here):
// the progress of a SharePoint Online copy job. No member is called by the parts.
namespace Microsoft.SharePoint.Client
{
    public class CopyJobProgress
    {
    }
}
