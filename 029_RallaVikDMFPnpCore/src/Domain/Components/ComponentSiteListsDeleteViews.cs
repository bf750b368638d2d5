/*
 * XML-serializable component listing the list views to delete, read from repeated View elements
 * under the shared Component type name.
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
    public class ComponentSiteListsDeleteViews : CommonBase
    {
        [XmlElement(ElementName = "View")]
        public List<SiteListDeleteViews> Views { get; set; }
    }
}
