/*
 * Mutable data holder behind ISpSiteCollection that describes one site collection request. It
 * carries the URL, template identifier, title, numeric timezone and language ids, a storage size
 * in gigabytes, an optional hub site, administrator names and a list flag. No values are
 * validated.
 */
using RallaVik.DMF.CommandExtensions.NewSiteCollection.ViewModel;
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.DMF.CommandExtensions.NewSiteCollection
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
