/*
 * Builds a provisioning template as plain text by surrounding caller-supplied XML fragments with
 * fixed opening and closing tags in the pnp namespace. AddTemplateWrapperXml writes the header
 * first: the XML declaration, the Provisioning root, Preferences, the Templates container and a
 * ProvisioningTemplate element carrying the base site template and scope. It then writes the body,
 * followed by the closing tags in reverse order. Each section wrapper encloses one fragment in its
 * list element, and several of them can be chained as string extensions. AddParametersToXml
 * substitutes parameter tokens by plain text replacement.
 */
using System;
using System.Text;
using RallaVik.DMF.PnpCore.Domain.PnP;

namespace RallaVik.DMF.PnpCore.Helpers
{
    public static class PnpTemplateHelper
    {
        private const string XmlDeclaration = "<?xml version=\"1.0\"?>";
        private const string ProvisioningStart = "<pnp:Provisioning xmlns:pnp=\"http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema\">";
        private const string ProvisioningEnd = "</pnp:Provisioning>";
        private const string PreferencesStartAndEnd = "<pnp:Preferences Generator=\"OfficeDevPnP.Core, Version=2.28.1807.0, Culture=neutral, PublicKeyToken=5e633289e95c321a\" />";
        private const string TemplatesStart = "<pnp:Templates ID=\"CONTAINER-TEMPLATE-00130E33A7B24A12A4C21F20ADA2D6F8\" >";
        private const string TemplatesEnd = "</pnp:Templates>";
        /// <summary>
        /// {0} and {1} are filled by string.Format in AddTemplateHeader; the IDs here and on the
        /// Templates container are fixed, so every generated template carries the same IDs.
        /// </summary>
        private const string ProvisioningTemplateStart = "<pnp:ProvisioningTemplate ID=\"TEMPLATE-00130E33A7B24A12A4C21F20ADA2D6F8\" Version=\"1\" BaseSiteTemplate=\"{0}\" Scope=\"{1}\">";
        private const string ProvisioningTemplateEnd = "</pnp:ProvisioningTemplate>";
        private const string TermGroupsStart = "<pnp:TermGroups>";
        private const string TermGroupsEnd = "</pnp:TermGroups>";
        private const string SiteFieldsStart = "<pnp:SiteFields>";
        private const string SiteFieldsEnd = "</pnp:SiteFields>";
        private const string ContentTypesStart = "<pnp:ContentTypes>";
        private const string ContentTypesEnd = "</pnp:ContentTypes>";

        private const string FeaturesStart = "<pnp:Features>";
        private const string FeaturesEnd = "</pnp:Features>";

        private const string SiteCollectionFeaturesStart = "<pnp:SiteFeatures>";
        private const string SiteCollectionFeaturesEnd = "</pnp:SiteFeatures>";

        private const string ListsStart = "<pnp:Lists>";
        private const string ListsEnd = "</pnp:Lists>";

        /// <summary>
        /// Each call yields one complete document with body_Xml placed unchanged inside
        /// ProvisioningTemplate. Nothing is escaped or checked, so the fragments must already be
        /// well-formed XML for the result to be well-formed. For example, baseSiteTemplate "A" and
        /// templateScope "B" give BaseSiteTemplate="A" Scope="B".
        /// </summary>
        public static string AddTemplateWrapperXml(this string body_Xml, string baseSiteTemplate, 
            string templateScope, TemplateParameters parameters = null)
        {
            var sb = new StringBuilder();
            AddTemplateHeader(sb, baseSiteTemplate, templateScope, parameters);
            sb.AppendLine(body_Xml);
            Add_TemplateFooter(sb);
            return sb.ToString();
        }

        /// <summary>
        /// Unlike the other single-section wrappers this is not an extension method; it returns the
        /// fragment between TermGroups tags, each piece on its own line.
        /// </summary>
        public static string AddTermSetsWrapperXml(string termSets_Xml)
        {
            var sb = new StringBuilder();
            sb.AppendLine(TermGroupsStart);
            sb.AppendLine(termSets_Xml);
            sb.AppendLine(TermGroupsEnd);
            return sb.ToString();
        }

        public static string AddSiteColumnsWrapperXml(this string siteColumns_Xml)
        {
            var sb = new StringBuilder();
            sb.AppendLine(SiteFieldsStart);
            sb.AppendLine(siteColumns_Xml);
            sb.AppendLine(SiteFieldsEnd);
            return sb.ToString();
        }

        public static string AddSiteContentTypesWrapperXml(this string siteContentTypes_Xml)
        {
            var sb = new StringBuilder();
            sb.AppendLine(ContentTypesStart);
            sb.AppendLine(siteContentTypes_Xml);
            sb.AppendLine(ContentTypesEnd);
            return sb.ToString();
        }

        /// <summary>
        /// Site features nest inside Features, so this wrapper opens both elements and closes them
        /// in reverse order.
        /// </summary>
        public static string AddSiteCollectionFeaturesWrapperXml(string SiteCollectionFeatures_Xml)
        {
            var sb = new StringBuilder();
            sb.AppendLine(FeaturesStart);
            sb.AppendLine(SiteCollectionFeaturesStart);
            sb.AppendLine(SiteCollectionFeatures_Xml);
            sb.AppendLine(SiteCollectionFeaturesEnd);
            sb.AppendLine(FeaturesEnd);
            return sb.ToString();
        }

        public static string AddSiteListsWrapperXml(this string siteLists_Xml)
        {
            var sb = new StringBuilder();
            sb.AppendLine(ListsStart);
            sb.AppendLine(siteLists_Xml);
            sb.AppendLine(ListsEnd);
            return sb.ToString();
        }

        /// <summary>
        /// Replaces every occurrence of each key with its value, as literal text with no XML
        /// awareness, in the order GetParameters returns them. A later key is therefore also
        /// replaced inside values already substituted. For example, key "{Title}" with value "Docs"
        /// turns Name="{Title}" into Name="Docs". With null or empty parameters the xml comes back
        /// unchanged.
        /// </summary>
        public static string AddParametersToXml(string xml, TemplateParameters parameters)
        {
            if (parameters != null && parameters.Count > 0)
            {
                foreach (var each in parameters.GetParameters())
                {
                    xml = xml.Replace(each.Key, each.Value);
                }
            }
            return xml;
        }


        private static void AddTemplateHeader(StringBuilder sb,
            string baseSiteTemplate, string templateScope,
            TemplateParameters parameters = null)
        {
            // An XML declaration must come first in a document, which is why the header is written
            // before any body text.
            sb.AppendLine(XmlDeclaration);

            sb.AppendLine(ProvisioningStart);

            sb.AppendLine(PreferencesStartAndEnd);

            sb.AppendLine(TemplatesStart);

            sb.AppendLine(string.Format(ProvisioningTemplateStart, baseSiteTemplate, templateScope));
        }

        /// <summary>
        /// Closes the three elements opened by the header, innermost first; Preferences is
        /// self-closing and needs no end tag.
        /// </summary>
        private static void Add_TemplateFooter(StringBuilder sb)
        {
            sb.AppendLine(ProvisioningTemplateEnd);

            sb.AppendLine(TemplatesEnd);

            sb.AppendLine(ProvisioningEnd);
        }
    }
}
