/*
 * Returns a fixed tree-view icon for restricted sites, resolved for the bound visual through
 * UriToBitmapImageConverter.GetImageUriForDpi. A non-Visual value is passed on as null.
 */
using System;
using System.Globalization;

namespace RallaVik.DMF.WPFExtensions.TreeView
{
    public class RestrictedSiteImageSourceConverter : OneWayConverter
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return UriToBitmapImageConverter.GetImageUriForDpi(@"pack://application:,,,/RallaVik.DMF.WPFExtensions;component/TreeView/Images/SharePoint_Read_16x16.png", value as System.Windows.Media.Visual);
        }
    }
}
