/*
 * Root RallaVik element holding repeated Bundle elements; the list starts empty, so a file without
 * bundles yields zero entries.
 */
using System;
using System.Collections.Generic;
using RallaVik.DMF.PnpCore.Domain.Bundles;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Data
{
  [Serializable(), XmlRoot(ElementName = "RallaVik")]
  public class BundleData
  {
    [XmlElement(ElementName = "Bundle")]
    public List<Bundle> Bundles { get; set; } = new List<Bundle>();
  }
}
