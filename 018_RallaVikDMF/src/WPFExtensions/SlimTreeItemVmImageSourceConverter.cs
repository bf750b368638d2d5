/*
 * Converts a bound icon path and visual into a BitmapImage. The path is first resolved through
 * ImageDpiUtility.GetImageUriForDpi, then loaded by UriToBitmapImageConverter.Convert, which
 * returns null if loading fails.
 */
using RallaVik.DMF.WPFExtensions.Utilities;
using System;
using System.Globalization;
using System.Windows.Media;

namespace RallaVik.DMF.WPFExtensions
{
    public class SlimTreeItemVmImageSourceConverter : OneWayMultiConverter
    {
        public override object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            string iconPath = values[0] as string;
            Visual visual = values[1] as Visual;

            return UriToBitmapImageConverter.Convert(ImageDpiUtility.GetImageUriForDpi(iconPath, visual));
        }
    }
}
