/*
 * Site collection creation operation built from an ISpSiteCollection and tagged
 * CreateSiteCollection. It copies the template, title, timezone and language IDs, storage size,
 * administrators, hub site URL and IncludeList flag.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Shared.Domain.SP { 
    public class SpSiteCollection : SpObject {
        public string SiteTemplate { get; set; }
        public string Title { get; set; }
        public uint TimezoneId { get; set; }
        public uint LanguageId { get; set; }
        public uint StorageInGigabytes { get; set; }
        public string[] Administrators { get; set; }
        public string HubSiteUrl { get; set; }
        public bool IncludeList { get; set; }

        public SpSiteCollection(ISpSiteCollection siteCollection) : base(Catalogue.OperationType.CreateSiteCollection, siteCollection.PackageKey, siteCollection.OptionKey, siteCollection.Url) {
            SiteTemplate = siteCollection.SiteTemplate;
            Title = siteCollection.Title;
            TimezoneId = siteCollection.TimezoneId;
            LanguageId = siteCollection.LanguageId;
            StorageInGigabytes = siteCollection.StorageInGigabytes;
            // A null administrator list becomes an empty array, so callers can loop over it
            // without a null check.
            Administrators = siteCollection.Administrators ?? System.Array.Empty<string>();
            // Only the hub site's URL is kept; HubSiteUrl is null when no hub site is given.
            HubSiteUrl = siteCollection.HubSite?.Url;
            IncludeList = siteCollection.IncludeList;
        }
    }
}
