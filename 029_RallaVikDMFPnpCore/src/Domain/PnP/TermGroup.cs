/*
 * XML mapping of a TermGroup element: its name, site-collection flag and update behaviour, plus a
 * TermSets wrapper holding TermSet children.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.PnP {
    [Serializable]
    [XmlType(TypeName = "TermGroup", Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema")]
    public class TermGroup {
        //#################### Public Proeprties ####################
        [XmlAttribute(AttributeName = "Name")]
        public string Name { get; set; }

        /// <summary>
        /// Upper-cased Name; it throws when Name is null.
        /// </summary>
        public string NameHashCode { get { return Name.ToUpper(); } }

        /// <summary>
        /// Absent from the XML, the attribute leaves the default false, so the group counts as a
        /// tenant group.
        /// </summary>
        [XmlAttribute(AttributeName = "SiteCollectionTermGroup")]
        public bool IsSiteCollectionTermGroup { get; set; }

        /// <summary>
        /// Always the negation of IsSiteCollectionTermGroup, and XmlIgnore keeps it out of the XML.
        /// </summary>
        [XmlIgnore]
        public bool IsTenantTermGroup { get { return !IsSiteCollectionTermGroup; } }

        [XmlAttribute(AttributeName = "UpdateBehavior")]
        public UpdateBehavior UpdateBehavior { get; set; }

        [System.Xml.Serialization.XmlArray(ElementName = "TermSets", Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema")]
        [System.Xml.Serialization.XmlArrayItem(ElementName = "TermSet", Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema")]
        public List<TermSet> TermSets { get; set; }
    }
}
