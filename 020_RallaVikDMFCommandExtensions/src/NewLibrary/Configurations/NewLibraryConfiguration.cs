/*
 * Maps the NewLibraryConfiguration XML root: a few global switches, a menu label and the list of
 * LibraryConfiguration entries.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.Configurations
{
  [Serializable]
  [XmlRoot(ElementName = "NewLibraryConfiguration")]
  public class NewLibraryConfiguration
  {
    /// <summary>
    /// Nullable, so an absent element reads as null rather than false, which lets callers tell "not
    /// set" from an explicit false; the same holds for the other bool? settings here.
    /// </summary>
    [XmlElement(ElementName = "LibraryCreationAtRootDisabled")]
    public bool? LibraryCreationAtRootDisabled { get; set; }

    [XmlElement(ElementName = "CheckForConfigurableSiteCollection")]
    public bool? CheckForConfigurableSiteCollection { get; set; }
    [XmlElement(ElementName = "MenuLabel")]
    public string MenuLabel { get; set; }
    [XmlElement(ElementName = "TestValidation")]
    public bool? TestValidation { get; set; }

    [XmlArray(ElementName = "LibraryConfigurations")]
    [XmlArrayItem(ElementName = "LibraryConfiguration")]
    public List<LibraryConfiguration> LibraryConfigurations { get; set; } = new List<LibraryConfiguration>();
  }
}
