/*
 * Picks a black or white foreground brush for a background color or solid brush, and returns a
 * transparent brush for any other value.
 */
using System;
using System.Globalization;
using System.Windows.Media;

namespace RallaVik.DMF.WPFExtensions.Converters;

class BackgroundToForegroundColorConverter : OneWayConverter
{
    public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
        switch (value)
        {
            case Color color:
                return Convert(color);
            case SolidColorBrush brush:
                return Convert(brush.Color);
            default:
                return Brushes.Transparent;
        }
    }

    private static Brush Convert(Color color)
    {
        return Convert(color.R, color.G, color.B);
    }

    private static Brush Convert(byte r, byte g, byte b)
    {
        if (IsColorLight(r, g, b)) return Brushes.Black;

        return Brushes.White;
    }

    private static bool IsColorLight(int r, int g, int b)
    {
        // Rec. 709 luminance weights on 0–255 channels, with alpha ignored; pure yellow (255, 255,
        // 0) scores about 236.6, above the 127.5 midpoint, so it gets black.
        return 0.2126 * r + 0.7152 * g + 0.0722 * b > 127.5;
    }
}
