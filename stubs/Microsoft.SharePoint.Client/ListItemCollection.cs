// Stand-in for Microsoft.SharePoint.Client.ListItemCollection (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class ListItemCollection : ClientObjectCollection<ListItem>
    {
        public ListItemCollection(ClientRuntimeContext context) : base(context)
        {
        }
    }
}
