// Stand-in for Microsoft.SharePoint.Client.ListItemCreationInformation (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class ListItemCreationInformation
    {
        public string FolderUrl { get; set; }

        public string LeafName { get; set; }
    }
}
