/*
 * SharePoint base site template names kept as constants. The NameAndConfigurationId forms add '#'
 * and a configuration number to a name, as GROUP#0 does to GROUP; STS#0 and STS#3 share the name
 * STS. Being const, these values are compiled into every caller.
 */
namespace RallaVik.Solutions.Provisioning.Shared.Domain.SP
{
    public struct SpBaseSiteTemplates
    {
        public const string MicrosoftTeamsSiteTemplateName = "GROUP";
        public const string MicrosoftTeamsSiteTemplateNameAndConfigurationId = "GROUP#0";
        public const string PersonalSpaceSiteTemplateName = "SPSPERS";
        public const string ClassicTeamSiteTemplateNameAndConfigurationId = "STS#0";
        public const string ModernTeamSiteTemplateNameAndConfigurationId = "STS#3";
        public const string CommunicationsSiteTemplateName = "SITEPAGEPUBLISHING";
        public const string CommunicationsSiteTemplateNameAndConfigurationId = "SITEPAGEPUBLISHING#0";
        public const string TenantAdminSiteTemplateNameAndConfigurationId = "TENANTADMIN#0";
    }
}
