/*
 * Answers whether a bound double is strictly less than a limit given as a string parameter; for
 * example, value 3.5 with parameter "10" gives true. A null value or a null parameter gives false.
 * A value that is not a boxed double, or a parameter that fails to parse, also gives false, after
 * a warning is logged.
 */
using DMFUtilities;
using System;
using System.Globalization;
using System.Windows.Data;

namespace RallaVik.DMF.WPFExtensions
{
    public class IsValueLessThanConverter : IValueConverter
    {
        public static readonly IValueConverter Instance = new IsValueLessThanConverter();

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is not null)
            {
                try
                {
                    double number = (double)value;
                    if (parameter is not null)
                    {
                        var limit = double.Parse((string)parameter);
                        return number < limit;
                    }
                }
                catch (Exception ex)
                {
                    Trace.WriteWarning($"Failed to compare values in IsValueLessThanConverter: {ex}");
                    return false;
                }
            }
            return false;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // One-way only: converting back yields null.
            return null;
        }
    }
}
