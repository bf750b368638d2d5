/*
 * Site template entry implementing ISiteTemplate, holding the TemplateNameAndConfigurationID
 * string, display name, description, an enabled flag and a sort order, all set by the constructor.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Shared.Domain.Data { 
    public class SiteTemplate : ISiteTemplate {
        public string TemplateNameAndConfigurationID { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public bool Enabled { get; set; }
        /// <summary>
        /// SortOrder is stored as given; nothing in this class sorts by it or checks its range.
        /// </summary>
        public int SortOrder { get; set; }

        public SiteTemplate(string templateNameAndConfigurationID, string name, string description, bool enabled, int sortOrder) {
            TemplateNameAndConfigurationID = templateNameAndConfigurationID;
            Name = name;
            Description = description;
            Enabled = enabled;
            SortOrder = sortOrder;
        }
    }
}
