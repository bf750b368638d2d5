using System;
using System.Globalization;

namespace RallaVik.DMF.WPFExtensions.Converters
{
    /// <summary>Shows a decimal value (such as an average rating) with at most two decimals.</summary>
    public class DecimalFormatterConverter : OneWayConverter
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return decimal.TryParse(value as string, NumberStyles.Number, CultureInfo.InvariantCulture, out var number)
                ? number.ToString("0.##", culture)
                : value;
        }
    }

    /// <summary>
    /// Shows the document ID of a "_dlc_DocIdUrl" value ("url, id"): the text after the first comma.
    /// </summary>
    public class DocIdUrlFormatterConverter : OneWayConverter
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var text = value as string;
            var comma = text?.IndexOf(',') ?? -1;
            return comma >= 0 ? text.Substring(comma + 1).Trim() : value;
        }
    }
}
