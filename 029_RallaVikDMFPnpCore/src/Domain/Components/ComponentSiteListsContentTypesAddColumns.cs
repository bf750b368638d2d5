/*
 * XML-serializable component listing content types with the columns to add, read from repeated
 * ContentType elements under the shared Component type name.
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
    public class ComponentSiteListsContentTypesAddColumns : CommonBase
    {
        [XmlElement(ElementName = "ContentType")]
        public List<SiteListContentType> ContentTypes { get; set; }
    }
}
