/*
 * Converts a ViewMode into a pack URI string that points at one of four 32x32 images in the
 * WPFExtensions assembly resources, for one-way bindings. Any input that is not a ViewMode, and
 * any mode without a case, yields an empty string.
 */
using System;
using System.Globalization;
using System.Windows;
using RallaVik.DMF.WPFExtensions.Windows;

namespace RallaVik.DMF.WPFExtensions.Controls.ModeSelector
{
    public class ViewModeToImageUriConverter : OneWayConverter
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            ViewMode viewMode;
            // Null or a value of any other type takes the else branch and returns an empty string
            // before the switch.
            if (value is ViewMode)
            {
                viewMode = (ViewMode)value;
            }
            else
            {
                return string.Empty;
            }
            // Each of the four modes maps to its own image path; other enum values hit the default
            // case.
            switch (viewMode)
            {
                case ViewMode.Browse:
                    return "pack://application:,,,/RallaVik.DMF.WPFExtensions;component/Resources/Images/OpenSubsite_32x32.png";
                case ViewMode.Favorites:
                    return "pack://application:,,,/RallaVik.DMF.WPFExtensions;component/Resources/Images/AddFolderToFavorites_32x32.png";
                case ViewMode.Recents:
                    return "pack://application:,,,/RallaVik.DMF.WPFExtensions;component/Resources/Images/AnimationDuration_32x32.png";
                case ViewMode.Search:
                    return "pack://application:,,,/RallaVik.DMF.WPFExtensions;component/Resources/Images/GroupSearchScope_32x32.png";
                default:
                    return string.Empty;
            }
        }
    }
}
