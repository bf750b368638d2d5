using System;
using System.Globalization;
using System.Linq;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Shows a list column value (FileItemField.DisplayValue) of a file list row. The binding's
    /// ConverterParameter is the column's field: a date-time column is shown in the field's (else
    /// the binding's) culture; multi-value lookups and choices are joined with ";".
    /// </summary>
    public class PropertyObjectConverter : OneWayConverter
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var text = value as string;
            if (string.IsNullOrEmpty(text) || !(parameter is miveRenField field)) return value;

            switch (field.Type?.ToLowerInvariant())
            {
                case "datetime":
                    var fieldCulture = field.LCID > 0 ? new CultureInfo(field.LCID, false) : culture;
                    return DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out var date)
                        ? date.ToString(fieldCulture.DateTimeFormat.ShortDatePattern + " " + fieldCulture.DateTimeFormat.ShortTimePattern, fieldCulture)
                        : text;
                case "lookupmulti":
                case "usermulti":
                    return ConvertLookupMulti(text);
                case "multichoice":
                    return ConvertMultiChoice(text);
                default:
                    return text;
            }
        }

        /// <summary>"1;#Anna;#2;#Ben" becomes "Anna;Ben": the ids are dropped, ";" in names becomes ":".</summary>
        public static string ConvertLookupMulti(string value)
        {
            if (string.IsNullOrEmpty(value) || !value.Contains(";#")) return value;
            var parts = value.Split(new[] { ";#" }, StringSplitOptions.None);
            return string.Join(";", parts.Where((p, i) => i % 2 == 1 && p.Length > 0).Select(p => p.Replace(';', ':')));
        }

        /// <summary>";#Red;#Blue;#" becomes "Red;Blue".</summary>
        public static string ConvertMultiChoice(string value)
        {
            if (string.IsNullOrEmpty(value) || !value.Contains(";#")) return value;
            return string.Join(";", value.Split(new[] { ";#" }, StringSplitOptions.RemoveEmptyEntries).Select(p => p.Replace(';', ':')));
        }

        /// <summary>
        /// A number typed in the web's culture as the invariant text a query compares with; an empty
        /// string when it is no number. For example "1.234,5" (de-DE) becomes "1234.5".
        /// </summary>
        public static string ConvertBack(string value, miveRenField field, int webCultureLcid)
        {
            var culture = webCultureLcid > 0 ? new CultureInfo(webCultureLcid, false) : CultureInfo.CurrentCulture;
            var text = (value ?? string.Empty).Replace(culture.NumberFormat.PercentSymbol, string.Empty).Trim();
            return decimal.TryParse(text, NumberStyles.Number, culture, out var number)
                ? number.ToString(CultureInfo.InvariantCulture)
                : string.Empty;
        }
    }
}
