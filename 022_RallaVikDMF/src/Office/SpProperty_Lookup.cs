/*
 * Writes Lookup-type fields. Both the XML and the custom property use the part of Value before its
 * first ';', so "12;#Oslo" gives "12". An empty DisplayValue, or a Value of ";#;#", counts as no
 * selection: the XML element gets the nil marker and no content, and the custom property is set to
 * "0".
 */
using System;
using DMFUtilities;
using rallavik.office.utilities;
using RallaVik.SharePoint.Types;
using XmlConvert = System.Xml.XmlConvert;

namespace RallaVik.DMF.Office
{
    class SpProperty_Lookup : SpProperty
    {
        internal SpProperty_Lookup(FieldValue fieldValue, bool isXmlFileFormat)
            : base(fieldValue, isXmlFileFormat)
        {
        }

        internal override string Xml => string.Format("<{0} xmlns='{1}' {3}>{2}</{0}>", fieldValue.Field.InternalName,
                                                      SourceID,
                                                      StringUtils.EscapeToXmlSafe(GetValue()), GetNil());

        internal override void SetCustomDocumentProperty(Microsoft.Office.Core.DocumentProperties props)
        {
            var value = GetValue();

            // Substitutes "0" when there is no selection, so the custom property is written with
            // "0" rather than an empty value.
            if (String.IsNullOrEmpty(value))
                value = "0";

            props.TrySetPropertyValue(XmlConvert.DecodeName(fieldValue.Field.InternalName), value);
        }

        private string GetValue()
        {
            if (String.IsNullOrEmpty(fieldValue.DisplayValue) || fieldValue.Value == ";#;#")
                return String.Empty;

            return fieldValue.Value.Substring(0, fieldValue.Value.IndexOf(";"));
        }

        protected override string GetNil()
        {
            if (String.IsNullOrEmpty(fieldValue.DisplayValue) || fieldValue.Value == ";#;#")
                return XsiNil;

            return string.Empty;
        }

    }
}
