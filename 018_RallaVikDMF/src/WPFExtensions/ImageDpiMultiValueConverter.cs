using RallaVik.DMF.WPFExtensions.Utilities;
using System;
using System.Globalization;
using System.Windows.Media;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Takes in an image string and a visual and returns a DPI-based
    /// image url
    /// </summary>
    public class ImageDpiMultiValueConverter : OneWayMultiConverter
    {
        /// <summary>
        /// values[0] is the image URI and values[1] the Visual; both indexes are read without a
        /// length check.
        /// </summary>
        public override object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            var uri = values[0] as string;
            if (string.IsNullOrWhiteSpace(uri))
            {
                // Returns the original value, so null or whitespace flows through unchanged.
                return values[0];
            }

            return ImageDpiUtility.GetImageUriForDpi(uri, (values[1]) as Visual);
        }
    }
}
