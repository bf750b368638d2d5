/*
 * Maps the XML settings for an update-library command: an enabled flag and a menu label, then
 * named configurations. Each configuration is tied to a site collection URL and carries its own
 * list of named, labelled library types.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.Configurations
{
  [Serializable]
  [XmlRoot(ElementName = "UpdateLibraryCommandConfiguration")]

  public class UpdateLibraryCommandConfiguration
  {
    /// <summary>
    /// Not nullable, so a missing CommandEnabled element reads as false.
    /// </summary>
    [XmlElement(ElementName = "CommandEnabled")]
    public bool CommandEnabled { get; set; }

    [XmlElement(ElementName = "MenuLabel")]
    public string MenuLabel { get; set; }

    /// <summary>
    /// Starts as an empty list, so a file without this element yields no entries instead of null.
    /// </summary>
    [XmlArray(ElementName = "UpdateLibraryConfigurations")]
    [XmlArrayItem(ElementName = "UpdateLibraryConfiguration")]
    public List<UpdateLibraryConfiguration> UpdateLibraryConfigurations { get; set; } = new List<UpdateLibraryConfiguration>();
  }

  [Serializable]
  [XmlType(TypeName = "UpdateLibraryConfiguration")]

  public class UpdateLibraryConfiguration
  {
    [XmlElement(ElementName = "Name")]
    public string Name { get; set; }
    [XmlElement(ElementName = "TypeLabel")]
    public string TypeLabel { get; set; }

    [XmlElement(ElementName = "SiteCollectionUrl")]
    public string SiteCollectionUrl { get; set; }

    [XmlArray(ElementName = "UpdateLibraryTypes")]
    [XmlArrayItem(ElementName = "UpdateLibraryType")]
    public List<UpdateLibraryType> UpdateLibraryTypes { get; set; } = new List<UpdateLibraryType>();
  }

  [Serializable]
  [XmlType(TypeName = "UpdateLibraryType")]

  public class UpdateLibraryType
  {
    [XmlElement(ElementName = "Name")]
    public string Name { get; set; }
    [XmlElement(ElementName = "Label")]
    public string Label { get; set; }
  }
}
