/*
 * Root RallaVik element of a content-type add-column file. Its repeated Component elements fill a
 * list that starts empty, so a file without any yields zero entries.
 */
using RallaVik.DMF.PnpCore.Domain.Components;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Data
{
  [Serializable(), XmlRoot(ElementName = "RallaVik")]
  public class SiteList_ContentType_AddColumnData
  {
    [XmlElement(ElementName = "Component")]
    public List<ComponentSiteLists_ContentTypes_AddColumns> Components { get; set; } = new List<ComponentSiteLists_ContentTypes_AddColumns>();
  }
}
