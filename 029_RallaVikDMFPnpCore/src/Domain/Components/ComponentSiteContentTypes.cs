using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.PnP;
using System;
using System.Xml;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Components
{
    /// <summary>
    /// ComponentSiteContentTypes is a container for a collection of XMLNodes. System.Xml.Serialization cannot
    /// handle property types of XMLNode[].
    /// XMLNode cannot handle the nested element yet the unique namespaces at each level so we strip the namespace at design time.
    /// </summary>
    [Serializable]
    [XmlType(TypeName = "Component", Namespace = "")]
    public class ComponentSiteContentTypes : ComponentPnpBase<ContentType>
    {
        /// <summary>
        /// Only ContentType elements in the 2018/05 PnP schema namespace are captured.
        /// </summary>
        [XmlAnyElement(Name = "ContentType", Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema")]
        public override XmlNode[] XmlNodes { get; set; }
    }
}
