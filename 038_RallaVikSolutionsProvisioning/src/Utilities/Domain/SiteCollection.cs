/*
 * Describes a site collection for OperationHelper.CreateSiteCollection, which range-checks the
 * time zone, language and storage numbers before casting them to uint, and always supplies a
 * HubSite object and a non-null Administrators array.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain
{
    public class SiteCollection : ISpSiteCollection
    {
        public string OptionKey { get; set; }
        public string PackageKey { get; set; }
        public string Url { get; set; }
        public string SiteTemplate { get; set; }
        public string Title { get; set; }
        public uint TimezoneId { get; set; }
        public uint LanguageId { get; set; }
        public uint StorageInGigabytes { get; set; }
        public ISpHubSite HubSite { get; set; }
        public string[] Administrators { get; set; }
        public bool IncludeList { get; set; }
    }
}
