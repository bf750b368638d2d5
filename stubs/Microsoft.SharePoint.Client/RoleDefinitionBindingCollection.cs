// Stand-in for Microsoft.SharePoint.Client.RoleDefinitionBindingCollection (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class RoleDefinitionBindingCollection : ClientObjectCollection<RoleDefinition>
    {
        public RoleDefinitionBindingCollection(ClientRuntimeContext context) : base(context)
        {
        }

        public void Add(RoleDefinition roleDefinition)
        {
            Items.Add(roleDefinition);
        }
    }
}
