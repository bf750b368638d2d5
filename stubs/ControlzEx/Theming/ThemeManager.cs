// Stand-in for ControlzEx.Theming.ThemeManager (ControlzEx is not served): puts a Theme's resource dictionary into
// the merged dictionaries of an Application or FrameworkElement, replacing the one it put there before, and raises
// ThemeChanged. Syncing with Windows reads the app mode and accent colour from the registry where there is one.
using System;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Media;
using Microsoft.Win32;

namespace ControlzEx.Theming
{
    public class ThemeManager
    {
        public const string BaseColorLight = "Light";
        public const string BaseColorDark = "Dark";

        private static readonly ConditionalWeakTable<object, Theme> Applied = new ConditionalWeakTable<object, Theme>();

        public static ThemeManager Current { get; } = new ThemeManager();

        public event EventHandler<ThemeChangedEventArgs> ThemeChanged;

        public ThemeSyncMode ThemeSyncMode { get; set; }

        /// <summary>The theme last applied to the element, else to the application, else null.</summary>
        public Theme DetectTheme(FrameworkElement frameworkElement)
        {
            if (frameworkElement != null && Applied.TryGetValue(frameworkElement, out var theme)) return theme;
            return DetectTheme(Application.Current);
        }

        public Theme DetectTheme(Application app)
        {
            return app != null && Applied.TryGetValue(app, out var theme) ? theme : null;
        }

        public Theme ChangeTheme(Application app, Theme newTheme) => Change(app, app?.Resources, newTheme);

        public Theme ChangeTheme(FrameworkElement frameworkElement, Theme newTheme) =>
            Change(frameworkElement, frameworkElement?.Resources, newTheme);

        public Theme ChangeThemeBaseColor(Application app, string baseColorScheme) =>
            ChangeTheme(app, With(DetectTheme(app), baseColorScheme, null, null));

        public Theme ChangeThemeBaseColor(FrameworkElement frameworkElement, string baseColorScheme) =>
            ChangeTheme(frameworkElement, With(DetectTheme(frameworkElement), baseColorScheme, null, null));

        public Theme ChangeThemeColorScheme(Application app, string colorScheme, Color accentColor) =>
            ChangeTheme(app, With(DetectTheme(app), null, colorScheme, accentColor));

        /// <summary>Applies the Windows app mode and/or accent colour to the application, as ThemeSyncMode says.</summary>
        public void SyncTheme()
        {
            var app = Application.Current;
            if (app == null || ThemeSyncMode == ThemeSyncMode.DoNotSync) return;

            var current = DetectTheme(app);
            string baseColor = null;
            string scheme = null;
            Color? accent = null;
            if (ThemeSyncMode.HasFlag(ThemeSyncMode.SyncWithAppMode))
            {
                var light = Registry.GetValue(
                    @"HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Themes\Personalize",
                    "AppsUseLightTheme", 1);
                baseColor = light is int i && i == 0 ? BaseColorDark : BaseColorLight;
            }

            if (ThemeSyncMode.HasFlag(ThemeSyncMode.SyncWithAccent)
                && Registry.GetValue(@"HKEY_CURRENT_USER\Software\Microsoft\Windows\DWM", "ColorizationColor", null) is int argb)
            {
                scheme = "Windows";
                accent = Color.FromRgb((byte)(argb >> 16), (byte)(argb >> 8), (byte)argb);
            }

            ChangeTheme(app, With(current, baseColor, scheme, accent));
        }

        private static Theme With(Theme theme, string baseColorScheme, string colorScheme, Color? accentColor)
        {
            return new Theme(baseColorScheme ?? theme?.BaseColorScheme ?? BaseColorLight,
                             colorScheme ?? theme?.ColorScheme ?? "Blue",
                             accentColor ?? theme?.AccentColor ?? Color.FromRgb(0x2B, 0x57, 0x9A));
        }

        private Theme Change(object target, ResourceDictionary resources, Theme newTheme)
        {
            if (resources == null || newTheme == null) return null;

            Applied.TryGetValue(target, out var oldTheme);
            if (oldTheme != null) resources.MergedDictionaries.Remove(oldTheme.Resources);
            resources.MergedDictionaries.Add(newTheme.Resources);
            Applied.Remove(target);
            Applied.Add(target, newTheme);
            ThemeChanged?.Invoke(this, new ThemeChangedEventArgs(target, oldTheme, newTheme));
            return newTheme;
        }
    }
}
