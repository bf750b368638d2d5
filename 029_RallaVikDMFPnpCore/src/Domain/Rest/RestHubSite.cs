/*
 * Plain data shapes for REST responses: channels, groups, group property bags and hub sites. Every
 * property on them is a string. Holder types carry lists of them under Value or Results. They hold
 * no logic, so deserialization fills them by property name.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.PnpCore.Domain.Rest
{
    public class RestChannel
    {
        public string Id { get; set; }

        public string DisplayName { get; set; }
    }

    /// <summary>
    /// Holds the channel list under a property named Value, unlike the group and hub site holders,
    /// which use Results.
    /// </summary>
    public class RestChannels
    {
        public List<RestChannel> Value { get; set; }
    }

    public class RestGroup
    {
        public string GroupId { get; set; }
        public string SiteId { get; set; }
        public string SiteUrl { get; set; }
        public string Title { get; set; }
    }

    public class RestGroupPropertyBag
    {
        public string GroupId { get; set; }
        public string GroupDocumentsUrl { get; set; }
        public string GroupDocumentsListId { get; set; }
        public string GroupType { get; set; }
        public string GroupAlias { get; set; }
    }

    public class RestGroups
    {
        public List<RestGroup> Results { get; set; }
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

    public class RestHubSites
    {
        public List<RestHubSite> Results { get; set; }
    }
}
