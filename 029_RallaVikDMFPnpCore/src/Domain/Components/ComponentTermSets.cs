/*
 * Binds a component's TermGroup elements in the PnP provisioning schema namespace to raw XML
 * nodes, which the base class converts into TermGroup objects or XML text.
 */
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.PnP;
using System;
using System.Xml;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Components
{
    [Serializable]
    [XmlType(TypeName = "Component", Namespace = "")]
    public class ComponentTermSets : ComponentPnpBase<TermGroup>
    {
        [XmlAnyElement(Name = "TermGroup", Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema")]
        public override XmlNode[] XmlNodes { get; set; }
    }
}
