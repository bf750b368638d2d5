/*
 * Maps stored text flags to bool and back. "1", "True" and "Yes" (in any case) are true, and
 * everything else, including null, is false. True and false are written back as "1" and "0".
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Globalization;

namespace RallaVik.DMF.PushFavorites.Management
{
    public class StringToBoolConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var stringValue = value as string;
            if (stringValue == "1" || string.Equals(stringValue, "True", StringComparison.OrdinalIgnoreCase) || string.Equals(stringValue, "Yes", System.StringComparison.OrdinalIgnoreCase))
                return true;

            return false;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return (bool) value ? "1" : "0";
        }
    }
}
