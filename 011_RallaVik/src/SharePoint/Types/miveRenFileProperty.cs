/*
 * Holds one named, typed property value and converts it to and from a property element whose name
 * and type attributes and inner text carry the three strings.
 */
using System.Xml;

namespace RallaVik.SharePoint.Types
{
    public class miveRenFileProperty
    {
        public string Name { get; set; }
        public string Type { get; set; }
        public string Value { get; set; }

        public miveRenFileProperty()
        {
        }

        public miveRenFileProperty(XmlNode xml)
        {
            Name = xml.Attributes["name"].Value;
            Type = xml.Attributes["type"].Value;
            Value = xml.InnerText;
        }

        public XmlNode ToXml()
        {
            // Each call builds a fresh XmlDocument, so the returned element belongs to that
            // document and must be imported before it is appended to another document.
            var xmlDocument = new XmlDocument();
            var nameNode = xmlDocument.CreateElement("property");

            XmlAttribute attribute = xmlDocument.CreateAttribute("name");
            attribute.Value = Name;
            nameNode.Attributes.Append(attribute);

            attribute = xmlDocument.CreateAttribute("type");
            attribute.Value = Type;
            nameNode.Attributes.Append(attribute);

            nameNode.InnerText = Value;

            return nameNode;
        }
    }
}
