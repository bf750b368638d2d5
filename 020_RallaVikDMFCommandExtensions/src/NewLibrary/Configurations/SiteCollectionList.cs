/*
 * Describes a list template as XML: its title, URL leaf, template type, content type bindings,
 * views and field references. Each View keeps its known settings as attributes and captures every
 * other child element as raw XML nodes. GetInnerViewProperties wraps those nodes in a
 * ListInstanceViewInner root and deserialises them into the query, row limit, aggregations, view
 * fields and JSLink. The inner type then offers helpers that test for aggregations, parse the row
 * limit and reduce the view fields to name arrays, optionally filtered against a list's real
 * fields.
 */
using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.Configurations
{
  [Serializable]
  [XmlType(TypeName = "ListInstance")]
  public class ListInstance
  {
    [XmlAttribute(AttributeName = "Title")]
    public string Title { get; set; }
    [XmlAttribute(AttributeName = "Description")]
    public string Description { get; set; }
    /// <summary>
    /// Maps the Url attribute; TryCreateLibrary overwrites it with the computed leaf URL before the
    /// list is created.
    /// </summary>
    [XmlAttribute(AttributeName = "Url")]
    public string LeafUrl { get; set; }
    [XmlAttribute(AttributeName = "TemplateType")]
    public int TemplateType { get; set; }
    [XmlAttribute(AttributeName = "ContentTypesEnabled")]
    public bool ContentTypesEnabled { get; set; }

    [XmlArray(ElementName = "ContentTypeBindings")]
    [XmlArrayItem(ElementName = "ContentTypeBinding")]
    public List<ListInstanceContentTypeBinding> ContentTypeBindings { get; set; } = new List<ListInstanceContentTypeBinding>();

    [XmlArray(ElementName = "Views")]
    [XmlArrayItem(ElementName = "View")]
    public List<ListInstanceView> Views { get; set; } = new List<ListInstanceView>();

    [XmlArray(ElementName = "FieldRefs")]
    [XmlArrayItem(ElementName = "FieldRef")]
    public List<SiteListFieldRef> FieldRefs { get; set; } = new List<SiteListFieldRef>();
  }

  [Serializable]
  [XmlType(TypeName = "ContentTypeBinding")]
  public class ListInstanceContentTypeBinding
  {
    [XmlAttribute(AttributeName = "ContentTypeID")]
    public string ContentTypeID { get; set; }
    [XmlAttribute(AttributeName = "Default")]
    public bool IsDefault { get; set; }
  }

  [Serializable]
  public class SiteListFieldRef
  {
    [XmlAttribute(AttributeName = "ID")]
    public string Id { get; set; }
    [XmlAttribute(AttributeName = "Name")]
    public string Name { get; set; }
    [XmlAttribute(AttributeName = "Hidden")]
    public bool Hidden { get; set; }
    [XmlAttribute(AttributeName = "Required")]
    public bool Required { get; set; }
    [XmlAttribute(AttributeName = "DisplayName")]
    public string DisplayName { get; set; }
  }

  [Serializable]
  [XmlType(TypeName = "View")]
  public class ListInstanceView
  {
    [XmlAttribute(AttributeName = "Name")]
    public string Name { get; set; }
    [XmlAttribute(AttributeName = "DefaultView")]
    public bool IsDefaultView { get; set; }
    [XmlAttribute(AttributeName = "MobileView")]
    public bool IsMobileView { get; set; }
    [XmlAttribute(AttributeName = "MobileDefaultView")]
    public bool IsMobileDefaultView { get; set; }
    /// <summary>
    /// Defaults to Html when the Type attribute is absent, because XmlSerializer only sets
    /// attributes that are present.
    /// </summary>
    [XmlAttribute(AttributeName = "Type")]
    public ViewType ViewType { get; set; } = ViewType.Html;
    [XmlAttribute(AttributeName = "Scope")]
    public ViewScope ViewScope { get; set; }

    [XmlAttribute(AttributeName = "DisplayName")] 
    public string DisplayName { get; set; }

    [XmlAttribute(AttributeName = "Url")] 
    public string Url { get; set; }
    [XmlAttribute(AttributeName = "Level")]
    public int Level { get; set; }
    [XmlAttribute(AttributeName = "BaseViewID")]
    public int BaseViewID { get; set; }

    public bool Has_ContentTypeID() => !string.IsNullOrWhiteSpace(ContentTypeID);
    [XmlAttribute(AttributeName = "ContentTypeID")]
    public string ContentTypeID { get; set; }
    [XmlAttribute(AttributeName = "DefaultViewForContentType")]
    public bool DefaultViewForContentType { get; set; }
    [XmlAttribute(AttributeName = "ImageUrl")]
    public string ImageUrl { get; set; }

    /// <summary>
    /// Captures every child element of the View that no other member maps; it stays null for a View
    /// with no child elements.
    /// </summary>
    [XmlAnyElement]
    public XmlNode[] ChildXmlNodes { get; set; }

    /// <summary>
    /// Rebuilds the captured children as one document so the serializer can bind them to
    /// ListInstanceViewInner. For example, &lt;Query&gt;…&lt;/Query&gt;&lt;RowLimit
    /// Paged="true"&gt;30&lt;/RowLimit&gt; becomes
    /// &lt;ListInstanceViewInner&gt;&lt;Query&gt;…&lt;/Query&gt;&lt;RowLimit
    /// Paged="true"&gt;30&lt;/RowLimit&gt;&lt;/ListInstanceViewInner&gt;. A View with no child
    /// elements makes the loop throw.
    /// </summary>
    public ListInstanceViewInner GetInnerViewProperties()
    {
      var sb = new StringBuilder();
      // The wrapper name must match the XmlType name of ListInstanceViewInner, which
      // ListInstanceViewInnerElementName also holds; otherwise the serializer rejects it as the
      // root.
      sb.Append("<ListInstanceViewInner>");
      foreach (var xmlNode in ChildXmlNodes)
      {
        sb.Append(xmlNode.OuterXml);
      }
      sb.Append("</ListInstanceViewInner>");
      return Serializer.DeserialiseString<ListInstanceViewInner>(sb.ToString(), false, nameof(GetInnerViewProperties), true);
    }

    /// <summary>
    /// Joins the raw child elements with no wrapper element and passes the combined text through
    /// UnstandardiseXml.
    /// </summary>
    public string GetListViewUnstandardisedXml()
    {
      var sb = new StringBuilder();
      foreach (var xmlNode in ChildXmlNodes)
      {
        sb.Append(xmlNode.OuterXml);
      }
      return sb.ToString().UnstandardiseXml();
    }
  }

  [Serializable]
  [XmlType(TypeName = "ListInstanceViewInner")]
  public class ListInstanceViewInner
  {
    /// <summary>
    /// Captures the whole Query element as a raw node rather than binding it to a typed object.
    /// </summary>
    [XmlAnyElement(Name = "Query")]
    public XmlNode Query { get; set; }

    /// <summary>
    /// Uses the inner XML of the Query element, so the Query tags themselves are dropped; throws
    /// when the view had no Query element.
    /// </summary>
    public string GetQueryUnstandarisedXml() => Query.InnerXml.UnstandardiseXml();

    [XmlElement(ElementName = "RowLimit")]
    public ListInstanceViewInnerRowLimit RowLimit { get; set; }

    [XmlElement(ElementName = "Aggregations")]
    public SiteListViewInnerAggregations Aggregations { get; set; }

    /// <summary>
    /// True only when an Aggregations element exists and its Value attribute holds non-whitespace
    /// text.
    /// </summary>
    public bool HasAggregation() => Aggregations != null && !string.IsNullOrWhiteSpace(Aggregations.Value);

    [XmlArray(ElementName = "ViewFields")]
    [XmlArrayItem(ElementName = "FieldRef")]
    public List<ListInstanceViewInnerFieldRef> ViewFields { get; set; } = new List<ListInstanceViewInnerFieldRef>();

    public const string ListInstanceViewInnerElementName = "ListInstanceViewInner";

    [XmlElement(ElementName = "JSLink")]
    public string JSLink { get; set; }

    public string[] ViewFieldsToNameArray() => ViewFields.Select(viewField => viewField.Name).ToArray();
    /// <summary>
    /// Keeps only the view field names that match a list field's InternalName, ignoring case, in
    /// view order and with the view's own casing. For example, view fields Title, mvitemno and Gone
    /// checked against list fields Title and mvItemNo give Title and mvitemno. The field collection
    /// must already be loaded, and it is scanned once for each view field.
    /// </summary>
    public string[] ViewFieldsToNameArrary(FieldCollection listFields)
    {
      var existingFieldNames = listFields.Select(f => f.InternalName);
      return ViewFields.Select(viewField => viewField.Name).Where(name => existingFieldNames.Contains(name, StringComparer.OrdinalIgnoreCase)).ToArray();
    }
  }

  [Serializable]
  [XmlType(TypeName = "FieldRef")]
  public class ListInstanceViewInnerFieldRef
  {
    [XmlAttribute(AttributeName = "Name")]
    public string Name { get; set; }

  }

  [Serializable]
  [XmlType(TypeName = "RowLimit")]
  public class ListInstanceViewInnerRowLimit
  {
    [XmlAttribute(AttributeName = "Paged")]
    public bool Paged { get; set; }

    [XmlText]
    public string Value { get; set; }

    /// <summary>
    /// Parses the element text as an unsigned integer: "30" gives 30 and true, while empty,
    /// missing, negative or non-numeric text gives null and false.
    /// </summary>
    public bool TryGetValue(out uint? rowLimitValue)
    {
      if (uint.TryParse(Value, out uint rowLimitOut))
      {
        rowLimitValue = rowLimitOut;
        return true;
      }

      rowLimitValue = null;
      return false;
    }
  }

  [Serializable]
  [XmlType(TypeName = "Aggregations")]
  public class SiteListViewInnerAggregations
  {
    [XmlAttribute(AttributeName = "Value")]
    public string Value { get; set; }
  }

}
