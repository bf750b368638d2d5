/*
 * Maps a ViewMode to its localized label by looking up a string resource through DMFApplication,
 * with one resource key for each of the four modes. Null, other types and unlisted modes all end
 * at the empty string.
 */
using System;
using System.Globalization;
using RallaVik.DMF.WPFExtensions.Windows;

namespace RallaVik.DMF.WPFExtensions.Controls.ModeSelector
{
    public class ViewModeToLabelConverter : OneWayConverter
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is ViewMode)
            {
                // A mode without a case drops out of the switch and reaches the final empty-string
                // return.
                switch ((ViewMode)value)
                {
                    case ViewMode.Browse:
                        return DMFApplication.Current.GetStringResource("_DMF__Browse");
                    case ViewMode.Favorites:
                        return DMFApplication.Current.GetStringResource("_DMF_P6_MyFavorites");
                    case ViewMode.Recents:
                        return DMFApplication.Current.GetStringResource("_DMF__Recent");
                    case ViewMode.Search:
                        return DMFApplication.Current.GetStringResource("_DMF_P9_Search");
                }
            }
            return string.Empty;
        }
    }
}
