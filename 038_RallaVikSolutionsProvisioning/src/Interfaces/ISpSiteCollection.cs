/*
 * COM-visible request to create a site collection. It carries keys, Url, template and title,
 * unsigned timezone, language and storage numbers, administrator names, an optional hub site and
 * an IncludeList flag.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [Guid("42666B06-6A5A-4093-A192-00195AB2293E")]
    [ComVisible(true)]
    public interface ISpSiteCollection
    {
        string OptionKey { get; set; }
        string PackageKey { get; set; }

        string Url { get; set; }

        string SiteTemplate { get; set; }

        string Title { get; set; }

        UInt32 TimezoneId { get; set; }

        UInt32 LanguageId { get; set; }

        UInt32 StorageInGigabytes { get; set; }

        String[] Administrators { get; set; }

        ISpHubSite HubSite { get; set; }

        Boolean IncludeList { get; set; }
    }
}
