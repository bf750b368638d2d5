// Stand-in for Microsoft.SharePoint.Client.ViewScope (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public enum ViewScope
    {
        DefaultValue = 0,
        Recursive = 1,
        RecursiveAll = 2,
        FilesOnly = 3
    }
}
