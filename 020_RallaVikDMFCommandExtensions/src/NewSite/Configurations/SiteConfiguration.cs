/*
 * XML-serializable settings for a site and its list: labels, URL parts, list naming pieces, a
 * validation switch with its rules, and extended properties.
 */
using RallaVik.DMF.CommandExtensions.Configurations;
using RallaVik.DMF.CommandExtensions.NewSite.Configurations.Interface;
using System;
using System.Collections.Generic;
namespace RallaVik.DMF.CommandExtensions.NewSite.Configurations {
    [Serializable]
    [System.Xml.Serialization.XmlType(TypeName = "SiteConfiguration")]
    public class SiteConfiguration : IListConfiguration {
        public string SiteNameLabel { get; set; }
        public SiteNumberLabel SiteNumberLabel { get; set; }
        public string SiteLeafUrlPrefix { get; set; }
        public string SiteCollectionUrl { get; set; }
        public string ListUrl { get; set; }
        public string ListDisplayName { get; set; }
        public string ListNoColumn { get; set; }
        public string ListPrefix { get; set; }
        public string ListSuffix { get; set; }
        public string ListNumPosition { get; set; }
        /// <summary>
        /// The element name equals the property name, so the XML shape is the same with or without
        /// this attribute.
        /// </summary>
        [System.Xml.Serialization.XmlElement(ElementName = "ValidationDisabled")]
        public bool ValidationDisabled { get; set; }
        /// <summary>
        /// Serialized as a Validations wrapper element holding one Validation element per model.
        /// </summary>
        [System.Xml.Serialization.XmlArray(ElementName = "Validations")]
        [System.Xml.Serialization.XmlArrayItem(ElementName = "Validation")]
        public List<ValidationModel> ValidationModels { get; set; }
        public ExtendedProperties ExtendedProperties { get; set; }
    }
}
