/*
 * XML-serializable component listing the content types whose columns are hidden, with two
 * attribute-driven options that control how the hiding is applied.
 */
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.MV;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Components
{
    [Serializable]
    [XmlType(TypeName = "Component")]
    public class ComponentSiteListsContentTypesHideColumns : CommonBase
    {
        [XmlElement(ElementName = "ContentType")]
        public List<SiteListContentType> ContentTypes { get; set; }

        /// <summary>
        /// Relaxed applies whenever the ProcessingType attribute is absent.
        /// </summary>
        [XmlAttribute(AttributeName = "ProcessingType")]
        public ProcessingType ProcessingType { get; set; } = ProcessingType.Relaxed;

        /// <summary>
        /// False unless the XML attribute sets it.
        /// </summary>
        [XmlAttribute(AttributeName = "MakeReadOnlyContentTypesEditable")]
        public bool MakeReadOnlyContentTypesEditable { get; set; }
    }
}
