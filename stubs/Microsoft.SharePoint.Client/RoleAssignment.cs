// Stand-in for Microsoft.SharePoint.Client.RoleAssignment (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class RoleAssignment : ClientObject
    {
        public RoleAssignment(ClientRuntimeContext context) : base(context)
        {
        }

        public User Member { get; internal set; }

        public RoleDefinitionBindingCollection RoleDefinitionBindings { get; internal set; }
    }
}
