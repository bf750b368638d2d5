// Stand-in for Microsoft.SharePoint.Client.RoleDefinitionCollection (SharePoint CSOM, not served here).
using System.Linq;

namespace Microsoft.SharePoint.Client
{
    public class RoleDefinitionCollection : ClientObjectCollection<RoleDefinition>
    {
        public RoleDefinitionCollection(ClientRuntimeContext context) : base(context)
        {
        }

        /// <summary>The built-in role definition of the type (Administrator is Full Control).</summary>
        public RoleDefinition GetByType(RoleType roleType)
        {
            return Items.FirstOrDefault(r => r.RoleTypeKind == roleType)
                ?? AddItem(new RoleDefinition(Context) { RoleTypeKind = roleType, Name = roleType == RoleType.Administrator ? "Full Control" : roleType.ToString() });
        }
    }
}
