/*
 * XML-serializable document set holding column values, which uses the XML type name DocumentSet.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain.Xml
{
    [System.Serializable]
    [XmlType(TypeName = "DocumentSet")]
    public class XmlDocumentSet
    {
        /// <summary>
        /// The column values serialize as a Properties element with one Column child per entry. The
        /// list starts non-null, so an empty set still serializes and deserialized columns are
        /// added to it.
        /// </summary>
        [XmlArray(ElementName ="Properties")]
        [XmlArrayItem(ElementName ="Column")]
        public List<XmlDocumentSetColumnValue> ColumnValues { get; set; } = new List<XmlDocumentSetColumnValue>();
    }

    [System.Serializable]
    [XmlType(TypeName = "Column")]
    public class XmlDocumentSetColumnValue
    {
        /// <summary>
        /// Name and Value are written as attributes, for example Column Name="Title" Value="Plan".
        /// </summary>
        [XmlAttribute(AttributeName = "Name")]
        public string Name { get; set; }

        [XmlAttribute(AttributeName = "Value")]
        public string Value { get; set; }
    }
}
