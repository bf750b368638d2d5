/*
 * XML-serializable component holding the list columns whose default values are set, read from
 * repeated Column elements.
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
    public class ComponentSiteListsColumnDefaultValues : CommonBase
    {
        [XmlElement(ElementName = "Column")]
        public List<SiteListColumn> Columns { get; set; }
    }
}
