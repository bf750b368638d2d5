/*
 * Maps a ColumnFilterMatchType to a display value from the application's resources, one key per
 * match type, for bindings that only read the value.
 */
using System;
using System.Windows;

namespace RallaVik.DMF.WPFExtensions
{
    public class ColumnFilterMatchTypeConverter : OneWayConverter
    {
        public override object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            ColumnFilterMatchType? columnFilterMatchType;
            // Null or any value that is not a ColumnFilterMatchType gives null rather than a
            // resource.
            if (value is ColumnFilterMatchType)
                columnFilterMatchType = (ColumnFilterMatchType)value;
            else
                return null;

            switch (columnFilterMatchType)
            {
                // TryFindResource returns null instead of throwing when the key is missing from
                // the resources.
                case ColumnFilterMatchType.Equal: return Application.Current.TryFindResource("_DMF_ColumnFilterEquals");
                case ColumnFilterMatchType.BeginsWith: return Application.Current.TryFindResource("_DMF_ColumnFilterBeginsWith");
                case ColumnFilterMatchType.NotEqual: return Application.Current.TryFindResource("_DMF_ColumnFilterNotEquals");
                case ColumnFilterMatchType.LessThan: return Application.Current.TryFindResource("_DMF_ColumnFilterLessThan");
                case ColumnFilterMatchType.LessThanOrEqual: return Application.Current.TryFindResource("_DMF_ColumnFilterLessThanOrEqual");
                case ColumnFilterMatchType.GreaterThan: return Application.Current.TryFindResource("_DMF_ColumnFilterGreaterThan");
                case ColumnFilterMatchType.GreaterThanOrEqual: return Application.Current.TryFindResource("_DMF_ColumnFilterGreaterThanOrEqual");
                // Any match type not listed above falls back to the contains resource, so an
                // unlisted value still shows a label.
                default: return Application.Current.TryFindResource("_DMF_ColumnFilterContains");
            }
        }
    }
}
