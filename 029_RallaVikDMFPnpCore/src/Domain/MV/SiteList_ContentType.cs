/*
 * XML mapping types for list content-type settings. A ContentType carries a name, an optional
 * parent ID and document template, and optional column-order and repair sections. Repair columns
 * nest name and correct-value property pairs two levels down. Separate small types name columns,
 * item values and the content types or views to delete. The Has_ methods treat blank strings as
 * absent for names, ParentID and FieldLinkProperty, but only null as absent for the element-backed
 * members. The upper-casing hash members let callers match names regardless of case.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.MV
{
  #region ContentType
  [Serializable(), XmlType(TypeName = "ContentType")]
  public class SiteList_ContentType
  {
    /// <summary>
    /// Returns null instead of throwing for a blank name, e.g. "  " gives null while "Document"
    /// gives "DOCUMENT".
    /// </summary>
    public string Name_Hash() { if (!Has_Name()) { return null; } return Name.ToUpper(); }

    public bool Has_Name() { return !string.IsNullOrWhiteSpace(Name); }

    [XmlAttribute(AttributeName = "Name")]
    public string Name { get; set; }

    /// <summary>
    /// Whitespace-only counts as missing, so ParentID=" " reports no parent.
    /// </summary>
    public bool Has_ParentID() { return !string.IsNullOrWhiteSpace(ParentID); }

    [XmlAttribute(AttributeName = "ParentID")]
    public string ParentID { get; set; }

    /// <summary>
    /// Checks only for null: an empty DocumentTemplate element yields "" and still counts as a
    /// setting.
    /// </summary>
    public bool Has_DocumentTemplate_Setting() { return DocumentTemplate != null; }

    [XmlElement(ElementName = "DocumentTemplate")]
    public string DocumentTemplate { get; set; }

    /// <summary>
    /// True only when a ColumnOrder element was present, even if it lists no columns.
    /// </summary>
    public bool Has_ColumnOrder() { return ColumnOrder != null; }

    [XmlElement(ElementName = "ColumnOrder")]
    public SiteList_AdditionalSettings_ContentType_ColumnOrder ColumnOrder { get; set; }

    public bool Has_RepairColumns() { return RepairColumns != null; }

    [XmlElement(ElementName = "RepairColumns")]
    public SiteList_AdditionalSettings_ContentType_RepairColumns RepairColumns { get; set; }

    /// <summary>
    /// Column elements placed directly under ContentType land here, separate from those nested
    /// inside ColumnOrder.
    /// </summary>
    [XmlElement(ElementName = "Column")]
    public List<SiteList_ContentType_Column> Columns { get; set; } = new List<SiteList_ContentType_Column>();
  }

  [Serializable(), XmlType(TypeName = "ColumnOrder")]
  public class SiteList_AdditionalSettings_ContentType_ColumnOrder
  {
    [XmlElement(ElementName = "Column")]
    public List<SiteList_ContentType_Column> Columns { get; set; } = new List<SiteList_ContentType_Column>();
  }

  [Serializable(), XmlType(TypeName = "RepairColumns")]
  public class SiteList_AdditionalSettings_ContentType_RepairColumns
  {
    /// <summary>
    /// Each RepairColumn element inside RepairColumns becomes one entry, holding the column name
    /// and optional property corrections.
    /// </summary>
    [XmlElement(ElementName = "RepairColumn")]
    public List<SiteList_ContentType_RepairColumn> Columns { get; set; } = new List<SiteList_ContentType_RepairColumn>();
  }

  [Serializable(), XmlType(TypeName = "RepairColumn")]
  public class SiteList_ContentType_RepairColumn
  {
    [XmlAttribute(AttributeName = "Name")]
    public string Name { get; set; }

    /// <summary>
    /// Null when the RepairColumn element has no RepairProperties child.
    /// </summary>
    public bool Has_RepairProperties() { return RepairProperties != null; }

    [XmlElement(ElementName = "RepairProperties")]
    public SiteList_AdditionalSettings_ContentType_RepairColumn_RepairProperties RepairProperties { get; set; }
  }

  [Serializable(), XmlType(TypeName = "RepairProperties")]
  public class SiteList_AdditionalSettings_ContentType_RepairColumn_RepairProperties
  {
    [XmlElement(ElementName = "RepairProperty")]
    public List<SiteList_ContentType_RepairColumn_Property> Properties { get; set; } = new List<SiteList_ContentType_RepairColumn_Property>();
  }

  /// <summary>
  /// One property correction: the property Name, its CorrectValue, and an optional
  /// FieldLinkProperty attribute.
  /// </summary>
  [Serializable(), XmlType(TypeName = "RepairProperty")]
  public class SiteList_ContentType_RepairColumn_Property
  {
    [XmlAttribute(AttributeName = "Name")]
    public string Name { get; set; }

    [XmlAttribute(AttributeName = "CorrectValue")]
    public string CorrectValue { get; set; }

    /// <summary>
    /// A blank FieldLinkProperty attribute is treated as missing, the same as one left out.
    /// </summary>
    public bool Has_FieldLinkProperty() { return !string.IsNullOrWhiteSpace(FieldLinkProperty); }

    [XmlAttribute(AttributeName = "FieldLinkProperty")]
    public string FieldLinkProperty { get; set; }
  }

  [Serializable(), XmlType(TypeName = "Column")]
  public class SiteList_ContentType_Column
  {
    public bool Has_Name() { return !string.IsNullOrWhiteSpace(Name); }

    [XmlAttribute(AttributeName = "Name")]
    public string Name { get; set; }
  }

  [Serializable(), XmlType(TypeName = "Column")]
  public class SiteListItem_Column
  {
    /// <summary>
    /// Throws NullReferenceException when the Name attribute was missing, since Name is then null.
    /// </summary>
    public string Name_HashCode { get { return Name.ToUpper(); } }

    [XmlAttribute(AttributeName = "Name")]
    public string Name { get; set; }

    [XmlAttribute(AttributeName = "Value")]
    public string Value { get; set; }

    public SiteListItem_Column() { }
  }

  [Serializable(), XmlType(TypeName = "ContentType")]
  public class SiteList_DeleteContentType
  {
    [XmlAttribute(AttributeName = "Name")]
    public string Name { get; set; }

    /// <summary>
    /// Upper-cased form for case-insensitive matching; a missing Name attribute makes this throw.
    /// </summary>
    public string Name_HashCode { get { return Name.ToUpper(); } }
  }

  [Serializable(), XmlType(TypeName = "View")]
  public class SiteList_DeleteViews
  {
    [XmlAttribute(AttributeName = "Title")]
    public string Title { get; set; }

    /// <summary>
    /// Upper-cased form for case-insensitive matching; a missing Title attribute makes this throw.
    /// </summary>
    public string Title_HashCode { get { return Title.ToUpper(); } }
  }

  #endregion ContentType
}
