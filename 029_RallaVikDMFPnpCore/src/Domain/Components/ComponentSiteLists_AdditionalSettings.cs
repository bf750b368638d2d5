/*
 * XML mapping for a Component element with one AdditionalSettings child. When the ProcessingType
 * attribute is missing, the initializer keeps it at Relaxed.
 */
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.MV;
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Components
{
  [Serializable(), XmlType(TypeName = "Component")]
  public class ComponentSiteLists_AdditionalSettings : CommonBase
  {
    [XmlAttribute(AttributeName = "ProcessingType")]
    public ProcessingType ProcessingType { get; set; } = ProcessingType.Relaxed;

    [XmlElement(ElementName = "AdditionalSettings")]
    public SiteList_AdditionalSettings AdditionalSettings { get; set; }
  }
}
