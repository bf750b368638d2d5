// Stand-in for Microsoft.Online.SharePoint.TenantAdministration.Tenant (SharePoint Online tenant administration CSOM,
// not served here): works on the site collections of the in-memory farm.
using System;
using System.Linq;
using Microsoft.SharePoint.Client;

namespace Microsoft.Online.SharePoint.TenantAdministration
{
    public class Tenant : ClientObject
    {
        public Tenant(ClientRuntimeContext context) : base(context)
        {
        }

        public SpoOperation CreateSite(SiteCreationProperties siteCreationProperties)
        {
            if (InMemoryFarm.FindWeb(siteCreationProperties.Url) != null)
            {
                InMemoryFarm.Fail($"A site already exists at url {siteCreationProperties.Url}.", "Microsoft.Online.SharePoint.Common.SpoException");
                return new SpoOperation(Context) { IsComplete = true };
            }
            Site site = InMemoryFarm.AddSite(siteCreationProperties.Url, siteCreationProperties.Title, siteCreationProperties.Template, (int)siteCreationProperties.Lcid);
            if (!string.IsNullOrWhiteSpace(siteCreationProperties.Owner))
            {
                site.RootWeb.EnsureUser(siteCreationProperties.Owner).IsSiteAdmin = true;
            }
            return new SpoOperation(Context) { IsComplete = true };
        }

        public SiteProperties GetSitePropertiesByUrl(string url, bool includeDetail)
        {
            Site site = InMemoryFarm.Sites.FirstOrDefault(s => s.Url.Equals(url?.TrimEnd('/'), StringComparison.OrdinalIgnoreCase));
            if (site == null)
            {
                InMemoryFarm.Fail("Cannot get site " + url + ".", "Microsoft.Online.SharePoint.Common.SpoNoSiteException");
                return new SiteProperties(Context) { Missing = true };
            }
            return new SiteProperties(Context) { Url = site.Url, Title = site.RootWeb.Title, LockState = "Unlock", Status = "Active" };
        }

        public void SetSiteAdmin(string siteUrl, string loginName, bool isSiteAdmin)
        {
            Site site = InMemoryFarm.FindSite(siteUrl);
            if (site == null)
            {
                InMemoryFarm.Fail("Cannot get site " + siteUrl + ".", "Microsoft.Online.SharePoint.Common.SpoNoSiteException");
                return;
            }
            site.RootWeb.EnsureUser(loginName).IsSiteAdmin = isSiteAdmin;
        }

        public void ConnectSiteToHubSite(string siteUrl, string hubSiteUrl)
        {
            Site site = InMemoryFarm.FindSite(siteUrl);
            if (site == null || InMemoryFarm.FindSite(hubSiteUrl) == null)
            {
                InMemoryFarm.Fail("Cannot get site " + (site == null ? siteUrl : hubSiteUrl) + ".", "Microsoft.Online.SharePoint.Common.SpoNoSiteException");
                return;
            }
            site.HubSiteUrl = hubSiteUrl;
        }
    }
}
