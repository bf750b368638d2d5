/*
 * XML mapping for a Component element whose repeated Column children give list columns, here used
 * for column default values.
 */
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.MV;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Components
{
  [Serializable(), XmlType(TypeName = "Component")]
  public class ComponentSiteLists_ColumnDefaultValues : CommonBase
  {
    [XmlElement(ElementName = "Column")]
    public List<SiteList_Column> Columns { get; set; }
  }
}
