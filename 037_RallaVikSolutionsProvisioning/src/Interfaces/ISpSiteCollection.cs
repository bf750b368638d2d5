/*
 * The request for IProvisioningClient.CreateSiteCollection: option and package keys, a URL, a
 * template string, a title, unsigned timezone and language IDs, storage in gigabytes, an
 * administrators array, an ISpHubSite and an IncludeList flag.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [ComVisible(true)]
    [Guid("42666B06-6A5A-4093-A192-00195AB2293E")]
    public interface ISpSiteCollection
    {
        string OptionKey { get; set; }

        string PackageKey { get; set; }

        string Url { get; set; }

        string SiteTemplate { get; set; }

        string Title { get; set; }

        uint TimezoneId { get; set; }

        uint LanguageId { get; set; }

        uint StorageInGigabytes { get; set; }

        string[] Administrators { get; set; }

        ISpHubSite HubSite { get; set; }

        bool IncludeList { get; set; }
    }
}
