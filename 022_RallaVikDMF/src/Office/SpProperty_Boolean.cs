using System;
using RallaVik.SharePoint.Types;
using XmlConvert = System.Xml.XmlConvert;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// Writes a yes/no column as an XML boolean ("true" / "false"); the column holds "1" / "0" (or true / false).
    /// </summary>
    class SpProperty_Boolean : SpProperty
    {
        internal SpProperty_Boolean(FieldValue fieldValue, bool isXmlFileFormat)
            : base(fieldValue, isXmlFileFormat)
        {
        }

        protected override string Text
        {
            get
            {
                var value = fieldValue.Value;
                if (string.IsNullOrEmpty(value))
                    return string.Empty;
                return XmlConvert.ToString(value == "1" || value == "-1" || value.Equals("true", StringComparison.OrdinalIgnoreCase));
            }
        }
    }
}
