/*
 * Root RallaVik element of a column default-value file. Its repeated Component elements fill a
 * list that starts empty, so a file without any yields zero entries.
 */
using RallaVik.DMF.PnpCore.Domain.Components;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Data
{
  [Serializable(), XmlRoot(ElementName = "RallaVik")]
  public class SiteList_ColumnDefaultValueData
  {
    [XmlElement(ElementName = "Component")]
    public List<ComponentSiteLists_ColumnDefaultValues> Components { get; set; } = new List<ComponentSiteLists_ColumnDefaultValues>();
  }
}
