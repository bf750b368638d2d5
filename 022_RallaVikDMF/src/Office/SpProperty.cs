using DMFUtilities;
using rallavik.office.utilities;
using RallaVik.SharePoint.Types;
using Microsoft.Office.Core;
using XmlConvert = System.Xml.XmlConvert;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// Writes one column value into an Office file: as a custom document property and as an element of the
    /// p:properties part (namespace: the column's SourceID). Text and any type without a writer of its own.
    /// </summary>
    class SpProperty
    {
        protected const string XsiNil = "xsi:nil='true'";

        protected readonly FieldValue fieldValue;
        protected readonly bool isXmlFileFormat;

        internal SpProperty(FieldValue fieldValue, bool isXmlFileFormat)
        {
            this.fieldValue = fieldValue;
            this.isXmlFileFormat = isXmlFileFormat;
        }

        /// <summary>The column's SourceID without braces, as the schema and the p:properties part name it.</summary>
        protected string SourceID => (fieldValue.Field.SourceID ?? string.Empty).Trim('{', '}');

        /// <summary>The value the file holds for the column; empty for none.</summary>
        protected virtual string Text => fieldValue.Value;

        internal virtual string Xml => string.Format("<{0} xmlns='{1}' {3}>{2}</{0}>", fieldValue.Field.InternalName,
                                                     SourceID, StringUtils.EscapeToXmlSafe(Text), GetNil());

        protected virtual string GetNil()
        {
            return string.IsNullOrEmpty(Text) ? XsiNil : string.Empty;
        }

        internal virtual void SetCustomDocumentProperty(DocumentProperties props)
        {
            props.TrySetPropertyValue(XmlConvert.DecodeName(fieldValue.Field.InternalName), Text);
        }

        internal void DeleteCustomDocumentProperty(DocumentProperties props)
        {
            props.TryDelete(XmlConvert.DecodeName(fieldValue.Field.InternalName));
        }
    }
}
