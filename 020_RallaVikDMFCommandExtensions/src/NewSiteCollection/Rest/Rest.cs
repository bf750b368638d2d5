/*
 * Types that JSON responses about hub sites are deserialized into: a generic wrapper holds its
 * payload in the d property, a collection holds a Results list, and each hub site item carries its
 * fields as strings.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.CommandExtensions.NewSiteCollection.Rest
{
    public class JsonWrapper<T>
    {
        public T d { get; set; }
    }

    public class RestHubSites
    {
        public List<RestHubSite> Results { get; set; }
    }

    public class RestHubSite
    {
        public string Description { get; set; }

        public string ID { get; set; }

        public string LogoUrl { get; set; }

        public string ParentHubSiteId { get; set; }

        public string SiteDesignId { get; set; }

        public string SiteId { get; set; }

        public string SiteUrl { get; set; }

        public string Targets { get; set; }

        public string TenantInstanceId { get; set; }

        public string Title { get; set; }
    }
}
