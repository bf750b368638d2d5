/*
 * Maps XML whose root element is searchsitetreetypes onto SearchTypes: its title, label and
 * menutext attributes, and each child type element as a SearchType with text, query and selected
 * attributes.
 */
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.WPFExtensions.Dialogs;

[Serializable()]
[XmlRoot("searchsitetreetypes")]
public class SearchTypes
{
    public SearchTypes()
    { }

    [XmlAttribute("title")]
    public string Title { get; set; }
    [XmlAttribute("label")]
    public string Label { get; set; }
    [XmlAttribute("menutext")]
    public string MenuText { get; set; }
    [XmlElement("type")]
    public System.Collections.Generic.List<SearchType> Types { get; set; }
}

[Serializable()]
public class SearchType
{
    /// <summary>
    /// XmlSerializer needs a public parameterless constructor to create instances during
    /// deserialization.
    /// </summary>
    public SearchType()
    { }
    public SearchType(string text, string query, bool selected)
        : this()
    {
        Text = text;
        Query = query;
        Selected = selected;
    }

    [XmlAttribute("text")]
    public string Text { get; set; }
    [XmlAttribute("query")]
    public string Query { get; set; }
    [XmlAttribute("selected")]
    public bool Selected { get; set; }
}
