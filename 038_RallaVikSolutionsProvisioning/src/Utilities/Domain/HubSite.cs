/*
 * Carries hub site properties as plain strings. The operations shown set only Url, from the
 * optional HUBSITEURL argument, so Url may be null even though the HubSite object is always
 * created.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain
{
    public class HubSite : ISpHubSite
    {
        public string Url { get; set; }
        public string Description { get; set; }
        public string ID { get; set; }
        public string LogoUrl { get; set; }
        public string ParentHubSiteId { get; set; }
        public string SiteDesignId { get; set; }
        public string SiteId { get; set; }
        public string Targets { get; set; }
        public string TenantInstanceId { get; set; }
        public string Title { get; set; }
    }
}
