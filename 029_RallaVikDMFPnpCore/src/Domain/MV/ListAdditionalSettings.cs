/*
 * Maps a list's AdditionalSettings XML block onto objects for XmlSerializer, covering enterprise
 * keyword settings, content types and indexed columns. Every child object and list starts
 * non-null, so a missing element leaves an empty object or an empty list rather than null. Several
 * types give a case-insensitive key by upper-casing a name, and that key throws if the name is
 * null.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.MV
{

    [Serializable]
    [XmlType("AdditionalSettings")]
    public class SiteListAdditionalSettings
    {
        [XmlElement("EnterpriseKeywords")]
        public SiteListAdditionalSettingsEnterpriseKeywords EnterpriseKeywords { get; set; } = new SiteListAdditionalSettingsEnterpriseKeywords();

        [XmlElement("ContentTypes")]
        public SiteListAdditionalSettingsContentTypes ContentTypes { get; set; } = new SiteListAdditionalSettingsContentTypes();

        [XmlElement("SiteListColumns")]
        public SiteListAdditionalSettingsColumns SiteListColumns { get; set; } = new SiteListAdditionalSettingsColumns();

    }

    [Serializable]
    [XmlType("EnterpriseKeywords")]
    public class SiteListAdditionalSettingsEnterpriseKeywords
    {

        [XmlAttribute("Enabled")]
        public bool Enabled { get; set; }

        [XmlAttribute("ApplyToSpecificContentTypes")]
        public bool ApplyToSpecificContentTypes { get; set; }

        /// <summary>
        /// Repeated ContentType elements sit directly inside EnterpriseKeywords with no wrapper
        /// element, and each becomes one entry.
        /// </summary>
        [XmlElement("ContentType")]
        public List<SiteListContentType> ContentTypes { get; set; } = new List<SiteListContentType>();
    }

    [Serializable]
    [XmlType("ContentTypes")]
    public class SiteListAdditionalSettingsContentTypes
    {

        [XmlElement("ContentType")]
        public List<SiteListContentType> ContentTypes { get; set; } = new List<SiteListContentType>();
    }

    [Serializable]
    [XmlType("Columns")]
    public class SiteListAdditionalSettingsColumns
    {
        [XmlElement("Index")]
        public SiteListAdditionalSettingsIndex Index { get; set; } = new SiteListAdditionalSettingsIndex();

    }

    [Serializable]
    [XmlType("Index")]
    public class SiteListAdditionalSettingsIndex
    {
        /// <summary>
        /// Each SiteListColumn element under Index becomes one entry, and no elements give an empty
        /// list.
        /// </summary>
        [XmlElement("SiteListColumn")]
        public List<SiteListAdditionalSettingsIndexSiteListColumn> SiteListColumn { get; set; } = new List<SiteListAdditionalSettingsIndexSiteListColumn>();
    }

    [Serializable] 
    [XmlType("SiteListColumn")]
    public class SiteListAdditionalSettingsIndexSiteListColumn
    {

        [XmlAttribute("Name")]
        public string Name { get; set; }
        /// <summary>
        /// Upper-cased Name used as a case-insensitive key, e.g. "Title" and "TITLE" both give
        /// "TITLE". It has no setter, so it is not written to XML.
        /// </summary>
        public string Name_HashCode
        {
            get { return this.Name.ToUpper(); }
        }
    }
}
