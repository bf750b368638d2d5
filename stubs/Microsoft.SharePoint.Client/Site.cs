// Stand-in for Microsoft.SharePoint.Client.Site (SharePoint CSOM, not served here): a site collection of the in-memory farm.
using System;
using System.Collections.Generic;

namespace Microsoft.SharePoint.Client
{
    public class Site : ClientObject
    {
        public Site(ClientRuntimeContext context) : base(context)
        {
            Features = new FeatureCollection(context);
            CustomListTemplates = new ListTemplateCollection(context);
        }

        public Guid Id { get; internal set; }

        public string Url { get; internal set; }

        public Web RootWeb { get; internal set; }

        internal string HubSiteUrl { get; set; }

        public FeatureCollection Features { get; }

        /// <summary>The list templates uploaded to the site collection's list template gallery.</summary>
        public ListTemplateCollection CustomListTemplates { get; }

        public ListTemplateCollection GetCustomListTemplates(Web web)
        {
            return CustomListTemplates;
        }

        internal IEnumerable<Web> AllWebs() => RootWeb?.AllWebs() ?? new Web[0];
    }
}
