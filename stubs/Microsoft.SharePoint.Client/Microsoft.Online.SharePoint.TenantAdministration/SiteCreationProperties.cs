// Stand-in for Microsoft.Online.SharePoint.TenantAdministration.SiteCreationProperties (tenant administration CSOM, not served here).
namespace Microsoft.Online.SharePoint.TenantAdministration
{
    public class SiteCreationProperties
    {
        public string Url { get; set; }

        public string Title { get; set; }

        public string Template { get; set; }

        public string Owner { get; set; }

        public uint Lcid { get; set; }

        public int TimeZoneId { get; set; }

        public long StorageMaximumLevel { get; set; }

        public double UserCodeMaximumLevel { get; set; }
    }
}
