/*
 * Root RallaVik element of a content-type required-column file. Its repeated Component elements
 * fill a list that starts empty, so a file without any entries yields zero components.
 */
using RallaVik.DMF.PnpCore.Domain.Components;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Data
{
  [Serializable(), XmlRoot(ElementName = "RallaVik")]
  public class SiteList_ContentType_RequiredColumnData
  {
    [XmlElement(ElementName = "Component")]
    public List<ComponentSiteLists_ContentTypes_RequiredColumns> Components { get; set; } = new List<ComponentSiteLists_ContentTypes_RequiredColumns>();
  }
}
