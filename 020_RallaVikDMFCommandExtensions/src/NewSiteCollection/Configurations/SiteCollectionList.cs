using System.Xml.Serialization;

namespace RallaVik.DMF.CommandExtensions.NewSiteCollection.Configurations
{
    /// <summary>
    /// Location of the numbering list and the names of its columns. A null column name means
    /// CreateNewSiteCollection uses its built-in default.
    /// </summary>
    [System.Serializable]
    [XmlType(TypeName = "SiteCollectionList")]
    public class SiteCollectionList
    {
        /// <summary>
        /// The property is named URL, but the XML element it maps to is "Url".
        /// </summary>
        [XmlElement(ElementName = "Url")]
        public string URL { get; set; }

        [XmlElement(ElementName = "DisplayName")]
        public string DisplayName { get; set; }

        /// <summary>
        /// Name of item number column in numbering list
        /// </summary>
        [XmlElement(ElementName = "ItemNoColumn")]
        public string ItemNoColumn { get; set; }

        /// <summary>
        /// Name of prefix column in numbering list
        /// </summary>
        [XmlElement(ElementName = "Prefix")]
        public string Prefix { get; set; }

        /// <summary>
        /// Name of suffix column in numbering list
        /// </summary>
        [XmlElement(ElementName = "Suffix")]
        public string Suffix { get; set; }

        /// <summary>
        /// Name of number position column in numbering list
        /// </summary>
        [XmlElement(ElementName = "NumPosition")]
        public string NumPosition { get; set; }
    }
}
