// Stand-in for ControlzEx.Theming.Theme (ControlzEx is not served): a base colour scheme ("Light"/"Dark") and a
// colour scheme name with its accent colour, as a resource dictionary of the Fluent.Ribbon brushes.
using System.Windows;
using System.Windows.Media;

namespace ControlzEx.Theming
{
    public class Theme
    {
        public Theme(string baseColorScheme, string colorScheme, Color accentColor)
        {
            BaseColorScheme = baseColorScheme;
            ColorScheme = colorScheme;
            AccentColor = accentColor;
            bool dark = baseColorScheme == ThemeManager.BaseColorDark;
            Resources = new ResourceDictionary
            {
                ["Fluent.Ribbon.Colors.AccentBaseColor"] = accentColor,
                ["Fluent.Ribbon.Brushes.AccentBaseColorBrush"] = Freeze(accentColor),
                ["Fluent.Ribbon.Brushes.White"] = Freeze(dark ? Color.FromRgb(0x25, 0x25, 0x25) : Colors.White),
                ["Fluent.Ribbon.Brushes.Black"] = Freeze(dark ? Colors.White : Colors.Black),
                ["Fluent.Ribbon.Brushes.Gray10"] = Freeze(dark ? Color.FromRgb(0x33, 0x33, 0x33) : Color.FromRgb(0xF3, 0xF3, 0xF3)),
            };
        }

        public string Name => BaseColorScheme + "." + ColorScheme;

        public string BaseColorScheme { get; }

        public string ColorScheme { get; }

        public Color AccentColor { get; }

        public ResourceDictionary Resources { get; }

        private static SolidColorBrush Freeze(Color color)
        {
            var brush = new SolidColorBrush(color);
            brush.Freeze();
            return brush;
        }
    }
}
