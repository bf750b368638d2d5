// Stand-in for Microsoft.SharePoint.Client.RoleAssignmentCollection (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class RoleAssignmentCollection : ClientObjectCollection<RoleAssignment>
    {
        public RoleAssignmentCollection(ClientRuntimeContext context) : base(context)
        {
        }

        public RoleAssignment Add(User principal, RoleDefinitionBindingCollection roleBindings)
        {
            return AddItem(new RoleAssignment(Context) { Member = principal, RoleDefinitionBindings = roleBindings });
        }
    }
}
