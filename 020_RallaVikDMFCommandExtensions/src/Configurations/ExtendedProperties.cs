using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.CommandExtensions.Configurations
{
    /// <summary>
    /// The ExtendedProperties section of a library or site type: the settings list (ListDisplayName) and the
    /// user property read from it (SourceColumn) and written to the new item (DestinationColumn).
    /// </summary>
    [Serializable]
    [XmlType("ExtendedProperties")]
    public class ExtendedProperties
    {
        [XmlElement(ElementName = "ListDisplayName")]
        public string ListDisplayName { get; set; }

        [XmlArray(ElementName = "Properties")]
        [XmlArrayItem(ElementName = "Property")]
        public List<ExtendedProperty> Properties { get; set; } = new List<ExtendedProperty>();
    }

    [Serializable]
    [XmlType("ExtendedProperty")]
    public class ExtendedProperty
    {
        [XmlElement(ElementName = "Label")]
        public string Label { get; set; }

        [XmlElement(ElementName = "SourceColumn")]
        public string SourceColumn { get; set; }

        [XmlElement(ElementName = "DestinationColumn")]
        public string DestinationColumn { get; set; }

        [XmlElement(ElementName = "Required")]
        public bool Required { get; set; }
    }
}
