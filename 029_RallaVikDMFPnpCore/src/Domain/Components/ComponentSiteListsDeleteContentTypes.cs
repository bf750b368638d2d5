/*
 * XML-serializable component listing the content types to delete from lists, read from repeated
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
    public class ComponentSiteListsDeleteContentTypes : CommonBase
    {
        [XmlElement(ElementName = "ContentType")]
        public List<SiteListDeleteContentType> ContentTypes { get; set; }
    }
}
