/*
 * Single-value form of DynamicUriToBitmapConverter. The converter parameter is passed first and
 * the bound value second, so either one can carry the URI or the DPI scale.
 */
using System;
using System.Globalization;

namespace RallaVik.DMF.WPFExtensions
{
    public class StaticUriToBitmapConverter : OneWayConverter
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return s_dynamicConverter.Convert(new[] { parameter, value });
        }

        private static readonly DynamicUriToBitmapConverter s_dynamicConverter = new DynamicUriToBitmapConverter();

    }
}
