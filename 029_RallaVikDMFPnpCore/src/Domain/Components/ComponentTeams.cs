/*
 * Deserialises a component element's repeated Team children into a list of Team objects alongside
 * the common base properties.
 */
using RallaVik.DMF.PnpCore.Domain.Common;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Components
{
    [Serializable]
    [XmlType(TypeName = "Component")]
    public class ComponentTeams : CommonBase
    {
        [XmlElement(ElementName = "Team")]
        public List<MV.Team> Teams { get; set; }
    }
}
