// Stand-in for Microsoft.Online.SharePoint.TenantAdministration.SiteProperties (tenant administration CSOM, not served here).
using Microsoft.SharePoint.Client;

namespace Microsoft.Online.SharePoint.TenantAdministration
{
    public class SiteProperties : ClientObject
    {
        public SiteProperties(ClientRuntimeContext context) : base(context)
        {
        }

        public string Url { get; internal set; }

        public string Title { get; internal set; }

        public string LockState { get; internal set; }

        public string Status { get; internal set; }
    }
}
