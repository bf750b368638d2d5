/*
 * XML-serializable component holding the calculated columns for site lists, read from repeated
 * Column elements under the shared Component type name.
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
    public class ComponentSiteListsCalculatedColumns : CommonBase
    {
        [XmlElement(ElementName = "Column")]
        public List<SiteListCalculatedColumn> Columns { get; set; }
    }
}
