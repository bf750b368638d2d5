/*
 * Maps a bound boolean to a stack orientation: true gives Vertical, while false, null or any
 * non-boolean value gives Horizontal.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;

namespace RallaVik.DMF.WPFExtensions.CellControls;

public class BoolToOrientationConverter : OneWayConverter
{
    public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
        return value is bool b && b ? Orientation.Vertical : Orientation.Horizontal;
    }
}
