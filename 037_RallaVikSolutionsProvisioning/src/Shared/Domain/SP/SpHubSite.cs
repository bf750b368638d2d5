/*
 * Hub site data holder with string-typed properties, including the IDs, and a parameterless
 * constructor. Unlike the other SP types, it does not derive from SpObject and carries no
 * operation type.
 */
namespace RallaVik.Solutions.Provisioning.Shared.Domain.SP { 
    public class SpHubSite {
        public string? Url { get; set; }
        public string? Description { get; set; }
        public string? ID { get; set; }
        public string LogoUrl { get; set; }
        public string ParentHubSiteId { get; set; }
        public string SiteDesignId { get; set; }
        public string SiteId { get; set; }
        public string Targets { get; set; }
        public string TenantInstanceId { get; set; }
        public string Title { get; set; }
        public SpHubSite() { }
    }
}
