/*
 * Maps a bound bool to WPF Visibility: true shows the element, and false collapses it so it takes
 * no layout space.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace RallaVik.DMF.CommandExtensions.Internal
{
    public class BoolToVisibilityConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The unboxing cast throws for a null or non-bool value.
            if ((bool)value)
                return Visibility.Visible;
            return Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
