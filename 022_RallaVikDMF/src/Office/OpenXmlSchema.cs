using System.Linq;
using System.Text;
using DMFUtilities;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// The content type schema part (ct:contentTypeSchema) that goes with the p:properties part: one schema for
    /// the properties element, listing the promotable columns, and one per column namespace (SourceID).
    /// </summary>
    class OpenXmlSchema
    {
        private const string PropertiesNamespace = "http://schemas.microsoft.com/office/2006/metadata/properties";

        private readonly DmfSpContentType _contentType;

        internal OpenXmlSchema(DmfSpContentType contentType)
        {
            _contentType = contentType;
        }

        internal string Get()
        {
            var groups = _contentType.OpenXmlSchemaFields.GroupBy(f => (f.SourceID ?? string.Empty).Trim('{', '}')).ToList();
            var xml = new StringBuilder();
            xml.AppendFormat("<ct:contentTypeSchema ct:_=\"\" ma:_=\"\" ma:contentTypeName=\"{0}\" ma:contentTypeID=\"{1}\" ma:contentTypeVersion=\"{2}\" ma:contentTypeDescription=\"{3}\" ma:contentTypeScope=\"\" ma:versionID=\"\"" +
                             " xmlns:ct=\"http://schemas.microsoft.com/office/2006/metadata/contentType\" xmlns:ma=\"http://schemas.microsoft.com/office/2006/metadata/properties/metaAttributes\">",
                StringUtils.EscapeToXmlSafe(_contentType.Name), _contentType.Id, _contentType.Version, StringUtils.EscapeToXmlSafe(_contentType.Description));

            xml.AppendFormat("<xsd:schema targetNamespace=\"{0}\" ma:root=\"true\" ma:fieldsID=\"\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns:p=\"{0}\"", PropertiesNamespace);
            for (var i = 0; i < groups.Count; i++)
                xml.AppendFormat(" xmlns:ns{0}=\"{1}\"", i + 2, groups[i].Key);
            xml.Append(">");
            for (var i = 0; i < groups.Count; i++)
                xml.AppendFormat("<xsd:import namespace=\"{0}\"/>", groups[i].Key);
            xml.Append("<xsd:element name=\"properties\"><xsd:complexType><xsd:sequence><xsd:element name=\"documentManagement\"><xsd:complexType><xsd:all>");
            for (var i = 0; i < groups.Count; i++)
                foreach (var field in groups[i])
                    xml.AppendFormat("<xsd:element ref=\"ns{0}:{1}\" minOccurs=\"0\"/>", i + 2, field.InternalName);
            xml.Append("</xsd:all></xsd:complexType></xsd:element></xsd:sequence></xsd:complexType></xsd:element></xsd:schema>");

            foreach (var group in groups)
            {
                xml.AppendFormat("<xsd:schema targetNamespace=\"{0}\" elementFormDefault=\"qualified\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns:dms=\"http://schemas.microsoft.com/office/2006/documentManagement/types\">", group.Key);
                xml.Append("<xsd:import namespace=\"http://schemas.microsoft.com/office/2006/documentManagement/types\"/>");
                foreach (var field in group)
                    xml.AppendFormat("<xsd:element name=\"{0}\" ma:displayName=\"{1}\" ma:internalName=\"{0}\" nillable=\"true\"><xsd:simpleType><xsd:restriction base=\"dms:{2}\"/></xsd:simpleType></xsd:element>",
                        field.InternalName, StringUtils.EscapeToXmlSafe(field.DisplayName), field.BaseType ?? field.Type);
                xml.Append("</xsd:schema>");
            }

            xml.Append("</ct:contentTypeSchema>");
            return xml.ToString();
        }
    }
}
