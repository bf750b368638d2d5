/*
 * Maps a bound boolean to text wrapping: true wraps with overflow, while false, null or any
 * non-boolean value leaves text unwrapped.
 */
using System;
using System.Globalization;
using System.Windows;

namespace RallaVik.DMF.WPFExtensions.CellControls;

public class BoolToTextWrappingConverter : OneWayConverter
{
    public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
        return value is bool b && b ? TextWrapping.WrapWithOverflow : TextWrapping.NoWrap;
    }
}
