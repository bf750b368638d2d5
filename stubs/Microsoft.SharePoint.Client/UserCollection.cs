// Stand-in for Microsoft.SharePoint.Client.UserCollection (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class UserCollection : ClientObjectCollection<User>
    {
        public UserCollection(ClientRuntimeContext context) : base(context)
        {
        }
    }
}
