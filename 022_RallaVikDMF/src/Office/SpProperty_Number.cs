using System.Globalization;
using RallaVik.SharePoint.Types;
using XmlConvert = System.Xml.XmlConvert;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// Writes a number or currency column: the value shown in the web's culture (e.g. "1.234,5") is written
    /// culture-neutral ("1234.5"); a value that is no number is written as none.
    /// </summary>
    class SpProperty_Number : SpProperty
    {
        private readonly CultureInfo _cultureInfo;

        internal SpProperty_Number(FieldValue fieldValue, bool isXmlFileFormat, CultureInfo cultureInfo)
            : base(fieldValue, isXmlFileFormat)
        {
            _cultureInfo = cultureInfo ?? CultureInfo.CurrentCulture;
        }

        protected override string Text =>
            decimal.TryParse(fieldValue.Value, NumberStyles.Any, _cultureInfo, out var number) ? XmlConvert.ToString(number) : string.Empty;
    }
}
