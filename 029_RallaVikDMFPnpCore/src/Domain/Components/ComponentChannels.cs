/*
 * XML-serializable component holding the channels read from repeated Channel elements; like the
 * other component classes, it serializes under the type name Component.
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
    public class ComponentChannels : CommonBase
    {
        [XmlElement(ElementName = "Channel")]
        public List<Team_Channel> Channels { get; set; }
    }
}
