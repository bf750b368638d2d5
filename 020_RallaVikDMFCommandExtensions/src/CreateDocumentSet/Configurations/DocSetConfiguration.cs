/*
 * XML-serializable settings in which each site entry holds list numbering settings plus a list of
 * libraries. Each library has its own document-set content type and name and number columns.
 * Serializer maps this root type to its own file, separate from DefaultConfiguration, and two
 * nullable flags let callers tell an absent setting from an explicit false.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using RallaVik.DMF.CommandExtensions.CreateDocumentSet.Configurations.Interfaces;

namespace RallaVik.DMF.CommandExtensions.CreateDocumentSet.Configurations
{
    [XmlRoot("DocSetConfiguration")]
    [Serializable]
    public class DocSetConfiguration : IConfiguration<DocSetSiteConfiguration>
    {
        public string MenuLabel { get; set; }

        /// <summary>
        /// Nullable, so an absent element or xsi:nil deserializes to null rather than false,
        /// keeping "not configured" distinct from an explicit false.
        /// </summary>
        [XmlElement(IsNullable = true)]
        public bool? CreateDocSetInFolder { get; set; }


        /// <summary>
        /// Also nullable; a missing element leaves null, not false.
        /// </summary>
        [XmlElement(ElementName = "CheckForSingleFolderStructure")]
        public bool? CheckForSingleFolderStructure { get; set; }

        [XmlElement(ElementName = "SiteConfiguration")]
        public List<DocSetSiteConfiguration> SiteConfiguration { get; set; }
    }

    [Serializable]
    [XmlRoot(ElementName = "SiteConfiguration")]
    public class DocSetSiteConfiguration : IListConfiguration
    {
        public string Site { get; set; }
        public string ListUrl { get; set; }
        public string ListDisplayName { get; set; }
        public string ListNoColumn { get; set; }
        public string ListPrefix { get; set; }
        public string ListSuffix { get; set; }
        public string ListNumPosition { get; set; }

        /// <summary>
        /// Repeated &lt;Library&gt; elements sit directly inside a site element with no wrapper, so
        /// one site can list several libraries.
        /// </summary>
        [XmlElement(ElementName = "Library")]
        public List<Library> Library { get; set; }
    }

    /// <summary>
    /// Holds the document-set settings per library, so different libraries under one site can use
    /// different content types and columns.
    /// </summary>
    [Serializable]
    [XmlRoot(ElementName = "Library")]
    public class Library : IDocSetConfiguration
    {
        public string Name { get; set; }
        public string DocSetContentType { get; set; }
        public string DocSetNameColumn { get; set; }
        public string DocSetNumberColumn { get; set; }
    }
}
