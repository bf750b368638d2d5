/*
 * Converts a bound value to a WPF Visibility for one-way XAML bindings. The value is read as a
 * bool and inverted when IsReversed is set. True maps to Visible, and false maps to Collapsed, or
 * to Hidden when UseHidden is set.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Globalization;
using System.Windows.Controls;
using RallaVik.DMF.PushFavorites.Management.Model;

namespace RallaVik.DMF.PushFavorites.Management
{
    public sealed class BoolToVisibilityConverter : IValueConverter
    {
        private bool _isReversed = false;
        public bool IsReversed
        {
            get { return _isReversed; }
            set { _isReversed = value; }
        }

        private bool _useHidden = false;
        public bool UseHidden
        {
            get { return _useHidden; }
            set { _useHidden = value; }
        }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Convert.ToBoolean accepts bools, numbers and "True"/"False" text, and null gives
            // false. So with IsReversed set, a true value ends up Collapsed (or Hidden).
            bool boolValue = System.Convert.ToBoolean(value, CultureInfo.InvariantCulture);

            if (IsReversed)
                boolValue = !boolValue;

            if (boolValue == true)
                return Visibility.Visible;
            else
                return UseHidden ? Visibility.Hidden : Visibility.Collapsed;
        }

        public object
            ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
