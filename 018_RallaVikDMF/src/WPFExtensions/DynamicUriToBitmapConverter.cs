/*
 * Turns a bound image URI and a DPI scale into an ImageSource through ImageDpiUtility, and returns
 * null when no usable URI is found. GetRequiredValues accepts the two values in either order. The
 * string becomes the URI and the double becomes the scale. When no positive scale is supplied, the
 * application's DPI scale is used.
 */
using RallaVik.DMF.WPFExtensions.Utilities;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows.Media;

namespace RallaVik.DMF.WPFExtensions
{
    public class DynamicUriToBitmapConverter : OneWayMultiConverter
    {
        public override object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            return Convert(values);
        }

        internal ImageSource Convert(object[] values)
        {
            var (uri, dpi) = GetRequiredValues(values);
            if (!string.IsNullOrWhiteSpace(uri))
            {
                return ImageDpiUtility.GetBitmapImageForDpi(uri, dpi);
            }
            return null;
        }

        private static (string uri, double dpi) GetRequiredValues(IReadOnlyList<object> values)
        {
            // Any count other than two yields an empty URI, so Convert returns null.
            if (values.Count != 2)
            {
                return (string.Empty, 1d);
            }

            string uri = values[0] as string;

            if (string.IsNullOrWhiteSpace(uri))
            {
                uri = values[1] as string;
            }

            // For example, {1.5, "a.png"} gives ("a.png", 1.5), the same as {"a.png", 1.5}.
            double dpi = values[1] is double ? (double)values[1] : 
                values[0] is double ? (double)values[0] :
                DpiHelper.GetDpiScaleForApplication();

            if (!string.IsNullOrWhiteSpace(uri) && dpi <= 0)
            {
                dpi = DpiHelper.GetDpiScaleForApplication();
            }

            return (uri, dpi);
        }
    }
}
