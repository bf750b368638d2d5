// Stand-in for Microsoft.SharePoint.Client.Navigation (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class Navigation : ClientObject
    {
        public Navigation(ClientRuntimeContext context) : base(context)
        {
        }

        public bool UseShared { get; set; }
    }
}
