// Stand-in for Microsoft.Online.SharePoint.TenantAdministration.SpoOperation (tenant administration CSOM, not served here):
// the in-memory farm completes its operations at once.
using Microsoft.SharePoint.Client;

namespace Microsoft.Online.SharePoint.TenantAdministration
{
    public class SpoOperation : ClientObject
    {
        public SpoOperation(ClientRuntimeContext context) : base(context)
        {
        }

        public bool IsComplete { get; internal set; }
    }
}
