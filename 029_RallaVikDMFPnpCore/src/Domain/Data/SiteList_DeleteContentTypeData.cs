/*
 * Root RallaVik element of a delete-content-type file. Its repeated Component elements fill a list
 * that starts empty, so a file without any yields zero entries.
 */
using RallaVik.DMF.PnpCore.Domain.Components;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Data
{
  [Serializable(), XmlRoot(ElementName = "RallaVik")]
  public class SiteList_DeleteContentTypeData
  {
    [XmlElement(ElementName = "Component")]
    public List<ComponentSiteLists_DeleteContentTypes> Components { get; set; } = new List<ComponentSiteLists_DeleteContentTypes>();
  }
}
