/*
 * Turns a bound ComboBoxItem into the string form of its Content, in both directions. Any other
 * value becomes an empty string. A binding that holds a selected combo item can therefore show or
 * store plain text.
 */
using System;
using System.Windows.Controls;
using System.Windows.Data;

namespace RallaVik.DMF.WPFExtensions
{
    public class ListItemStringConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            ComboBoxItem typeItem = value as ComboBoxItem;
            if (typeItem != null)
                return typeItem.Content.ToString();
            else
                return "";
        }

        /// <summary>
        /// ConvertBack works like Convert and also expects a ComboBoxItem, so a plain string coming
        /// back from the target becomes an empty string.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            ComboBoxItem typeItem = value as ComboBoxItem;
            if (typeItem != null)
                return typeItem.Content.ToString();
            else
                return "";
        }
    }
}
