/*
 * XML-serializable component holding the site list items read from repeated Item elements, under
 * the shared Component type name.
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
    public class ComponentSiteListItems : CommonBase
    {
        [XmlElement(ElementName = "Item")]
        public List<SiteListItem> Items { get; set; }
    }
}
