/*
 * Defines the XML shapes for the library template store and the folder-structure content store,
 * which are read with XmlSerializer. A Libraries root holds Library entries. Each entry carries a
 * name, its content type settings and a raw ListInstance element that is parsed into a typed
 * ListInstance only on request. A separate NewLibraryContents root holds named folder structures
 * whose dir elements nest to any depth. CreateNewLibrary looks entries up by Name in each store
 * and passes the chosen Library and FolderStructure on to list creation.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.Configurations
{
  [Serializable]
  [XmlRoot(ElementName = "Libraries")]
  public class Libraries
  {
    [XmlElement(ElementName = "Library")] 
    public List<Library> LibraryCollection { get; set; } = new List<Library>();
  }

  [Serializable]
  [XmlType(TypeName = "Library")]
  public class Library
  {
    [XmlAttribute(AttributeName = "Name")]
    public string Name { get; set; }

    /// <summary>
    /// Keeps the ListInstance child as raw nodes rather than as a typed object; GetListInstance
    /// turns the first of them into a ListInstance when asked.
    /// </summary>
    [XmlAnyElement(Name = "ListInstance")] 
    public XmlNode[] XmlNodes { get; set; }

    /// <summary>
    /// Needs at least one captured ListInstance element, and only the first is used. With none, the
    /// array is null and indexing throws, which the catch in TryCreateLibrary turns into a false
    /// result.
    /// </summary>
    public ListInstance GetListInstance() => Serializer.DeserialiseXmlNode<ListInstance>(XmlNodes[0], true, nameof(ListInstance));

    [XmlArray(ElementName = "ContentTypes")]
    [XmlArrayItem(ElementName = "ContentType")]
    public List<LibraryContentType> ContentTypes { get; set; } = new List<LibraryContentType>();
  }

  [Serializable]
  [XmlType(TypeName = "ContentType")]
  public class LibraryContentType
  {
    [XmlAttribute(AttributeName = "Name")]
    public string Name { get; set; }
    [XmlAttribute(AttributeName = "ParentID")]
    public string ParentID { get; set; }

    [XmlArray(ElementName = "ColumnOrder")]
    [XmlArrayItem(ElementName = "OrderColumn")]
    public List<ContentTypeColumnOrderColumn> ColumnOrder { get; set; }

    [XmlElement(ElementName = "Column")]
    public List<ContentTypeColumn> Columns { get; set; } = new List<ContentTypeColumn>();
  }

  [Serializable]
  [XmlType(TypeName = "OrderColumn")]
  public class ContentTypeColumnOrderColumn
  {
    [XmlAttribute(AttributeName = "Name")]
    public string Name { get; set; }
  }

  [Serializable]
  [XmlType(TypeName = "Column")]
  public class ContentTypeColumn
  {
    [XmlAttribute(AttributeName = "Name")]
    public string Name { get; set; }
    [XmlAttribute(AttributeName = "Hidden")]
    public bool Hidden { get; set; }
    [XmlAttribute(AttributeName = "Required")]
    public bool Required { get; set; }
  }

  [Serializable]
  [XmlRoot(ElementName = "NewLibraryContents")]
  public class LibraryContents
  {
    [XmlElement(ElementName = "FolderStructure")] 
    public List<FolderStructure> FolderStructures { get; set; } = new List<FolderStructure>();
  }

  [Serializable]
  [XmlType(TypeName = "FolderStructure")]
  public class FolderStructure
  {
    [XmlAttribute(AttributeName = "Name")]
    public string Name { get; set; }

    [XmlElement(ElementName = "dir")]
    public List<LibraryFolder> Folders { get; set; } = new List<LibraryFolder>();
  }

  [Serializable]
  [XmlType(TypeName = "dir")]
  public class LibraryFolder
  {
    /// <summary>
    /// Reads a lowercase name attribute, unlike the Name attribute used elsewhere in these stores.
    /// </summary>
    [XmlAttribute(AttributeName = "name")]
    public string Name { get; set; }

    /// <summary>
    /// Refers to its own type, so dir elements nest to any depth; a dir A holding a dir B gives B
    /// as A.Folders[0].
    /// </summary>
    [XmlElement(ElementName = "dir")]
    public List<LibraryFolder> Folders { get; set; } = new List<LibraryFolder>();
  }
}
