/*
 * XML-serialisable model of a list's additional settings: enterprise keyword options, content
 * types and columns to index, with element and attribute names fixed by the serialisation
 * attributes. Every nested object and list is created by its initializer, so a settings element
 * that lacks a child element still yields an empty object instead of null.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.MV
{
    #region Entity classes

    [Serializable]
    [XmlType(TypeName = "AdditionalSettings")]
    public class SiteList_AdditionalSettings
    {
        [XmlElement(ElementName = "EnterpriseKeywords")]
        public SiteList_AdditionalSettings_EnterpriseKeywords EnterpriseKeywords { get; set; } =
            new SiteList_AdditionalSettings_EnterpriseKeywords();

        [XmlElement(ElementName = "ContentTypes")]
        public SiteList_AdditionalSettings_ContentTypes ContentTypes { get; set; } =
            new SiteList_AdditionalSettings_ContentTypes();
        
        [XmlElement(ElementName = "SiteListColumns")]
        public SiteList_AdditionalSettings_Columns SiteListColumns { get; set; } =
            new SiteList_AdditionalSettings_Columns();
    }

    [Serializable]
    [XmlType(TypeName = "EnterpriseKeywords")]
    public class SiteList_AdditionalSettings_EnterpriseKeywords
    {
        [XmlAttribute(AttributeName = "Enabled")]
        public bool Enabled { get; set; }

        [XmlAttribute(AttributeName = "ApplyToSpecificContentTypes")]
        public bool ApplyToSpecificContentTypes { get; set; }

        /// <summary>
        /// XmlElement on a List means repeated ContentType elements sit directly under
        /// EnterpriseKeywords, with no wrapping list element.
        /// </summary>
        [XmlElement(ElementName = "ContentType")]
        public List<SiteList_ContentType> ContentTypes { get; set; } = new List<SiteList_ContentType>();
    }

    [Serializable]
    [XmlType(TypeName = "ContentTypes")]
    public class SiteList_AdditionalSettings_ContentTypes
    {
        [XmlElement(ElementName = "ContentType")]
        public List<SiteList_ContentType> ContentTypes { get; set; } = new List<SiteList_ContentType>();
    }

    [Serializable]
    [XmlType(TypeName = "Columns")]
    public class SiteList_AdditionalSettings_Columns
    {
        /// <summary>
        /// Columns to index are read from an Index element nested inside SiteListColumns.
        /// </summary>
        [XmlElement(ElementName = "Index")]
        public SiteList_Index Index { get; set; } = new SiteList_Index();
    }

    [Serializable]
    [XmlType(TypeName = "Index")]
    public class SiteList_Index
    {
        [XmlElement(ElementName = "SiteListColumn")]
        public List<SiteListColumn> SiteListColumn { get; set; } = new List<SiteListColumn>();
    }
    [Serializable]
    [XmlType(TypeName = "Column")]
    public class SiteList_CalculatedColumn
    {
        [XmlAttribute(AttributeName = "Name")]
        public string Name { get; set; }

        /// <summary>
        /// Upper-cased name used as a case-insensitive key; it throws if Name was never set.
        /// </summary>
        public string Name_HashCode
        {
            get { return Name.ToUpper(); }
        }

        [XmlAttribute(AttributeName = "Formula")]
        public string Formula { get; set; }
    }

    [Serializable]
    [XmlType(TypeName = "Column")]
    public class SiteList_Column
    {
        [XmlAttribute(AttributeName = "Name")]
        public string Name { get; set; }

        public string Name_HashCode
        {
            get { return Name.ToUpper(); }
        }

        [XmlAttribute(AttributeName = "PropertyName")]
        public string PropertyName { get; set; }

        /// <summary>
        /// XmlIgnore keeps DefaultValue out of the XML, so it is only ever set from code after
        /// deserialisation.
        /// </summary>
        [XmlIgnore]
        public string DefaultValue { get ; set; }
    }
    #endregion
}
