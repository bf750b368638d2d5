// Stand-in for Microsoft.SharePoint.Client.RoleDefinition (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class RoleDefinition : ClientObject
    {
        public RoleDefinition(ClientRuntimeContext context) : base(context)
        {
        }

        public string Name { get; internal set; }

        public RoleType RoleTypeKind { get; internal set; }
    }
}
