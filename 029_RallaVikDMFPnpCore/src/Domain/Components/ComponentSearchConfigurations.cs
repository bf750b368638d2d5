/*
 * Search-configuration component that keeps its content as untyped XML for ToXml to write back
 * out.
 */
using System;
using System.Xml;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Components
{
    [Serializable]
    [XmlType(TypeName = "Component")]
    public class ComponentSearchConfigurations : ComponentSearchBase
    {
        /// <summary>
        /// Overrides the ignored base property so the serializer collects matching
        /// SearchConfigurationSettings elements in the given namespace as raw nodes.
        /// </summary>
        [XmlAnyElement(Name= "SearchConfigurationSettings", Namespace= "http://schemas.datacontract.org/2004/07/Microsoft.Office.Server.Search.Portability")]
        public override XmlNode[] XmlNodes {get;set;}
    }
}
