/*
 * Formats a bound DateTime as the culture's short date pattern and short time pattern joined by a
 * space. The first bound value must be a DateTime, or the result is null. The second value, when
 * it is an int, is read as a culture identifier; anything else falls back to the current culture.
 * Converting back is not supported.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace RallaVik.DMF.WPFExtensions
{
    [ValueConversion(typeof(DateTime), typeof(string))]
    public class DateTimeConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            DateTime dateTime;
            if (values[0] is DateTime)
            {
                dateTime = (DateTime)values[0];
            }
            else
            {
                return null;
            }

            var maybeInt = values[1];
            if (maybeInt is int)
            {
                var lcid = (int)maybeInt;
                // Passing false makes the culture use its default formats and ignore any user
                // overrides.
                return Convert(dateTime, new CultureInfo(lcid, false));
            }

            return Convert(dateTime, CultureInfo.CurrentCulture);
        }

        private static string Convert(DateTime dateTime, CultureInfo culture)
        {
            return dateTime.ToString(
                culture.DateTimeFormat.ShortDatePattern + " " + culture.DateTimeFormat.ShortTimePattern, culture);
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
