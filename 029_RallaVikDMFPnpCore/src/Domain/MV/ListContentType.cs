/*
 * Maps a content type entry of the list settings, with its nested column order and column repair
 * rules, onto XmlSerializer objects. The Has methods let callers tell an absent element from a
 * present one: optional child elements stay null when absent, while the repeated Column list
 * starts empty. Names become case-insensitive keys by upper-casing, as in NameHash.
 */
using RallaVik.DMF.PnpCore.Domain.SP;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.MV
{

    [Serializable]
    [XmlType("ContentType")]
    public class SiteListContentType
    {
        /// <summary>
        /// Returns null instead of throwing when Name is null or whitespace, so callers can test
        /// for a missing name; e.g. "Document" gives "DOCUMENT".
        /// </summary>
        public string NameHash()
        {
            if (!HasName())
            {
                return null;
            }
            return this.Name.ToUpper();
        }

        public bool HasName()
        {
            return !String.IsNullOrWhiteSpace(this.Name);

        }
        [XmlAttribute("Name")]
        public string Name { get; set; }

        public bool HasParentID()
        {
            return !String.IsNullOrWhiteSpace(this.ParentID);
        }
        [XmlAttribute("ParentID")]
        public string ParentID { get; set; }

        /// <summary>
        /// Tests only for null, so an empty DocumentTemplate element, which reads as an empty
        /// string, still counts as a setting.
        /// </summary>
        public bool HasDocumentTemplateSetting()
        {
            return !(DocumentTemplate == null);
        }
        [XmlElement("DocumentTemplate")]
        public string DocumentTemplate { get; set; }

        /// <summary>
        /// Null means no ColumnOrder element was given, while a present but empty one gives an
        /// object with an empty Columns list.
        /// </summary>
        public bool Has_ColumnOrder()
        {
            return !(ColumnOrder == null);
        }
        [XmlElement("ColumnOrder")]
        public SiteListAdditionalSettingsContentTypeColumnOrder ColumnOrder { get; set; }

        public bool HasRepairColumns()
        {
            return !(RepairColumns == null);
        }
        [XmlElement("RepairColumns")]
        public SiteListAdditionalSettingsContentTypeRepairColumns RepairColumns { get; set; }


        /// <summary>
        /// Column elements directly under ContentType land here; those inside ColumnOrder go into
        /// that object's own list instead.
        /// </summary>
        [XmlElement("Column")]
        public List<SiteListContentTypeColumn> Columns { get; set; } = new List<SiteListContentTypeColumn>();
    }


    [Serializable]
    [XmlType("ColumnOrder")]
    public class SiteListAdditionalSettingsContentTypeColumnOrder
    {

        [XmlElement("Column")]
        public List<SiteListContentTypeColumn> Columns { get; set; } = new List<SiteListContentTypeColumn>();

    }

    [Serializable]
    [XmlType("RepairColumns")]
    public class SiteListAdditionalSettingsContentTypeRepairColumns
    {

        /// <summary>
        /// Each RepairColumn element inside the RepairColumns wrapper becomes one entry.
        /// </summary>
        [XmlElement("RepairColumn")]
        public List<SiteListContentTypeRepairColumn> Columns { get; set; } = new List<SiteListContentTypeRepairColumn>();

    }

    [Serializable]
    [XmlType("RepairColumn")]
    public class SiteListContentTypeRepairColumn
    {

        [XmlAttribute("Name")]
        public string Name { get; set; }

        public bool HasRepairProperties()
        {
            return !(RepairProperties == null);
        }
        [XmlElement("RepairProperties")]
        public SiteListAdditionalSettingsContentTypeRepairColumnRepairProperties RepairProperties { get; set; }
    }


    [Serializable]
    [XmlType("RepairProperties")]
    public class SiteListAdditionalSettingsContentTypeRepairColumnRepairProperties
    {

        [XmlElement("RepairProperty")]
        public List<SiteListContentTypeRepairColumnProperty> Properties { get; set; } = new List<SiteListContentTypeRepairColumnProperty>();
    }


    [Serializable]
    [XmlType("RepairProperty")]
    public class SiteListContentTypeRepairColumnProperty
    {
        [XmlAttribute("Name")]
        public string Name { get; set; }

        [XmlAttribute("CorrectValue")]
        public string CorrectValue { get; set; }

        /// <summary>
        /// True only when FieldLinkProperty has visible text; whitespace or a missing attribute
        /// counts as not set.
        /// </summary>
        public bool HasFieldLinkProperty()
        {
            return !String.IsNullOrWhiteSpace(this.FieldLinkProperty);
        }
        [XmlAttribute("FieldLinkProperty")]
        public string FieldLinkProperty { get; set; }
    }

    [Serializable]
    [XmlType("Column")]
    public class SiteListContentTypeColumn
    {
        public bool HasName()
        {
            return !String.IsNullOrWhiteSpace(this.Name);
        }
        [XmlAttribute("Name")]
        public string Name { get; set; }
    }

}
