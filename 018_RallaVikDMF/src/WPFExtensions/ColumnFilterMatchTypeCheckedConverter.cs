/*
 * Turns a ColumnFilterMatchType into a checked state and back, so each bool control bound with its
 * own match type as parameter is checked exactly when the bound value equals that parameter.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace RallaVik.DMF.WPFExtensions
{
    public class ColumnFilterMatchTypeCheckedConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return value is ColumnFilterMatchType columnFilterMatchType && parameter is ColumnFilterMatchType type && columnFilterMatchType == type;
        }
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {

            // Unchecked controls return Binding.DoNothing, so unchecking one never overwrites the
            // value just written by the newly checked one.
            return value is bool isChecked && isChecked && parameter is ColumnFilterMatchType type ? type : Binding.DoNothing;
        }
    }
}
