/*
 * Plain settable record that implements ISpHubSite, so hub-site data can be passed to the
 * provisioning interfaces as that interface type; every member is a string, identifiers included,
 * with no checks or defaults.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.DMF.CommandExtensions.NewSiteCollection.Configurations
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
