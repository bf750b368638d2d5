/*
 * XML-serializable component pairing the additional settings for site content types with a
 * processing mode taken from an attribute.
 */
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.MV;
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Components
{
    [Serializable]
    [XmlType(TypeName = "Component")]
    public class ComponentSiteContentTypesAdditionalSettings : CommonBase
    {
        [XmlElement(ElementName = "AdditionalSettings")]
        public SiteContentTypesAdditionalSettings AdditionalSettings { get; set; }


        /// <summary>
        /// Relaxed applies whenever the ProcessingType attribute is absent from the XML.
        /// </summary>
        [XmlAttribute(AttributeName = "ProcessingType")]
        public ProcessingType ProcessingType { get; set; } = ProcessingType.Relaxed;
    }
}
