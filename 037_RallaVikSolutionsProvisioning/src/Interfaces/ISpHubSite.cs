using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    /// <summary>
    /// A hub site, identified by its URL. Both site collections and teams use it.
    /// </summary>
    [ComVisible(true)]
    [Guid("6F3501C7-78F4-422C-B3AB-ADFAA489B1F8")]
    public interface ISpHubSite
    {
        string Url { get; set; }

        string Description { get; set; }

        string ID { get; set; }

        string LogoUrl { get; set; }

        string ParentHubSiteId { get; set; }

        string SiteDesignId { get; set; }

        string SiteId { get; set; }

        string Targets { get; set; }

        string TenantInstanceId { get; set; }

        string Title { get; set; }
    }
}
