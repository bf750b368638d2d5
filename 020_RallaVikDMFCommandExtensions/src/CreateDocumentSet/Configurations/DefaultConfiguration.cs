/*
 * XML-serializable default settings: a menu label and a flat list of per-site entries. Each entry
 * carries both the list numbering settings and the document-set content type and columns in one
 * object. Serializer maps this root type to the default configuration file.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using RallaVik.DMF.CommandExtensions.CreateDocumentSet.Configurations.Interfaces;

namespace RallaVik.DMF.CommandExtensions.CreateDocumentSet.Configurations
{
    [XmlRoot("DefaultConfiguration")]
    [Serializable]
    public class DefaultConfiguration : IConfiguration<SiteConfiguration>
    {
        public string MenuLabel { get; set; }

        /// <summary>
        /// Each repeated &lt;SiteConfiguration&gt; element directly under the root becomes one list
        /// entry, with no wrapping collection element.
        /// </summary>
        [XmlElement(ElementName = "SiteConfiguration")]
        public List<SiteConfiguration> SiteConfiguration { get; set; }
    }

    /// <summary>
    /// Implements both interfaces, so each site has exactly one content type and one name and
    /// number column pair, unlike DocSetConfiguration, which nests libraries.
    /// </summary>
    [Serializable]
    public class SiteConfiguration : IListConfiguration, IDocSetConfiguration
    {
        public string Site { get; set; }

        public string ListUrl { get; set; }

        public string ListDisplayName { get; set; }

        public string ListNoColumn { get; set; }

        public string ListPrefix { get; set; }

        public string ListSuffix { get; set; }

        public string ListNumPosition { get; set; }

        public string DocSetContentType { get; set; }

        public string DocSetNameColumn { get; set; }

        public string DocSetNumberColumn { get; set; }
    }
}
