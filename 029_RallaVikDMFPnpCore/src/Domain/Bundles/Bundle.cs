/*
 * Turns a bundle's XML into a tree of typed entities. XmlSerializer fills Licences and keeps every
 * unmapped child element in ChildXmlNodes. Get_Content re-parses each captured node and hands it
 * to the recursive Get_Content overload. That overload builds an entity for WebApplication,
 * SiteCollection, Site or List elements, gives it the properties read from the same element and
 * hangs it under its parent, then repeats for each child element. Elements with any other name are
 * skipped together with everything beneath them.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using Newtonsoft.Json;
using System.Xml;
using System.Xml.Linq;
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.DMF.PnpCore.Helpers;

namespace RallaVik.DMF.PnpCore.Domain.Bundles
{
  [Serializable(), XmlType(TypeName = "Bundle")]
  public class Bundle : CommonBase
  {
    #region Licences
    [XmlArray(ElementName = "Licences")]
    [XmlArrayItem(ElementName = "Licence")]
    public List<PackageLicence> Licences { get; set; } = new List<PackageLicence>();
    #endregion Licences

    #region Contents
    /// <summary>
    /// A null ChildXmlNodes makes Get_Content return an empty Bundle_Content with no children.
    /// </summary>
    public bool Has_Contents() { return ChildXmlNodes != null; }

    /// <summary>
    /// Collects each child element the serializer does not map to another member, such as the
    /// WebApplication or SiteCollection elements, as raw nodes for Get_Content to walk.
    /// </summary>
    [XmlAnyElement()]
    public XmlNode[] ChildXmlNodes { get; set; }

    /// <summary>
    /// Builds a new root on every call, so repeated calls give separate trees; top-level recognised
    /// elements become its Children.
    /// </summary>
    public Bundle_Content Get_Content()
    {
      Bundle_Content bundle_Content = new Bundle_Content();
      if (Has_Contents())
      {
        foreach (XmlNode xmlNode in ChildXmlNodes)
        {
          // Re-parsed as LINQ to XML so the recursive walk can read element names and child
          // elements.
          XElement xElement = XElement.Parse(xmlNode.OuterXml);
          Get_Content(xElement, bundle_Content);          
        }
      }
      return bundle_Content;
    }

    /// <summary>
    /// Recursive step: the switch picks the entity type from the element name (case-sensitive),
    /// then properties are attached and each child element is walked with the new entity as parent.
    /// </summary>
    private void Get_Content(XElement element, Bundle_BaseEntity parent)
    {
      Bundle_BaseEntity child = null;
      switch (element.Name.LocalName)
      {
        case SpBundleEntityTypes.WebApplication:
          child = DeserialisationHelper.Deserialise_Bundle_WebApplication(element);
          break;

        case SpBundleEntityTypes.SiteCollection:
          child = DeserialisationHelper.Deserialise_Bundle_SiteCollection(element);
          break;

        case SpBundleEntityTypes.Site:
          child = DeserialisationHelper.Deserialise_Bundle_Site(element);
          break;

        case SpBundleEntityTypes.List:
          child = DeserialisationHelper.Deserialise_Bundle_SiteList(element);
          break;

        default:
          // Returning here skips the properties and the recursion, so a List nested inside an
          // unrecognised wrapper element never reaches the tree.
          return;
      }

      BundleProperties properties = DeserialisationHelper.Deserialise_Bundle_Properties(element);
      child.Add_Properties(properties);
      // Add_Child also sets child.Parent, so every node in the finished tree can reach the root.
      parent.Add_Child(child);
      if (element.HasElements)
      {
        // Child elements that are not entity types reach the default branch and add nothing.
        foreach (XElement xElement in element.Elements())
        {
          Get_Content(xElement, child);
        }
      }
    }
    #endregion Contents
  }

  #region Bundle_BaseEntity
  /// <summary>
  /// Tree node shared by the root and every entity type; holds the Parent back-link, ordered
  /// Children and one property set.
  /// </summary>
  public abstract class Bundle_BaseEntity
  {
    public List<Bundle_BaseEntity> Children { get; private set; } = new List<Bundle_BaseEntity>();

    public Bundle_BaseEntity Parent { get; set; }

    public virtual void Add_Child(Bundle_BaseEntity child)
    {
      child.Parent = this;
      Children.Add(child);
    }

    #region Properties
    /// <summary>
    /// Stays null until Add_Properties runs; a second call replaces the earlier set rather than
    /// merging it.
    /// </summary>
    public BundleProperties Properties { get; private set; }

    public virtual void Add_Properties(BundleProperties properties)
    {
      this.Properties = properties;
    }
    #endregion Properties
  }
  #endregion Bundle_BaseEntity

  public class Bundle_Site : Bundle_BaseEntity
  {
  }

  /// <summary>
  /// Its four values can only be set through the constructor.
  /// </summary>
  public class Bundle_SiteCollection : Bundle_BaseEntity
  {
    #region Properties
    public UIOptionType OptionType { get; private set; }
    public string OptionKey { get; private set; }
    public string PackageKey { get; private set; }
    public bool? IncludeList { get; private set; }
    #endregion Properties

    #region Constructor
    public Bundle_SiteCollection(UIOptionType optionType, string optionKey, string packageKey, bool? includeList)
    {
      this.OptionType = optionType;
      this.OptionKey = optionKey;
      this.PackageKey = packageKey;
      this.IncludeList = includeList;
    }
    #endregion Constructor

  }
  public class Bundle_SiteList : Bundle_BaseEntity
  {
  }

  public class Bundle_WebApplication : Bundle_BaseEntity
  {
  }
}
