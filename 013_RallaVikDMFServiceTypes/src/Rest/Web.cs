/*
 * A site: its id, title, description, URLs, template, effective permissions, regional settings,
 * current change token and current user. Child sites appear twice, as Webs and as WebInfos, each a
 * Webs collection.
 */
using System;

namespace RallaVik.DMF.ServiceTypes.Rest
{
    public class Web : RestObject
    {
        public string Description { get; set; }

        public EffectiveBasePermissions EffectiveBasePermissions { get; set; }

        public Guid Id { get; set; }

        public RegionalSettings RegionalSettings { get; set; }

        public string ServerRelativeUrl { get; set; }

        public string Title { get; set; }

        public string Url { get; set; }

        public Webs WebInfos { get; set; }

        public Webs Webs { get; set; }

        public string WebTemplate { get; set; }

        public Changetoken CurrentChangeToken { get; set; }

        public User CurrentUser { get; set; }
    }
}
