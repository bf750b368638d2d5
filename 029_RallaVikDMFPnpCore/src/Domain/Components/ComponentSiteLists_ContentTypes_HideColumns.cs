/*
 * XML mapping for a Component element listing content types whose columns are hidden. A missing
 * ProcessingType attribute leaves Relaxed, and a missing MakeReadOnlyContentTypesEditable leaves
 * false, from the initializers.
 */
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.MV;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Components
{
  [Serializable(), XmlType(TypeName = "Component")]
  public class ComponentSiteLists_ContentTypes_HideColumns : CommonBase
  {
    [XmlAttribute(AttributeName = "ProcessingType")]
    public ProcessingType ProcessingType { get; set; } = ProcessingType.Relaxed;

    [XmlAttribute(AttributeName = "MakeReadOnlyContentTypesEditable")]
    public bool MakeReadOnlyContentTypesEditable { get; set; } = false;

    [XmlElement(ElementName = "ContentType")]
    public List<SiteList_ContentType> ContentTypes { get; set; }
  }
}
