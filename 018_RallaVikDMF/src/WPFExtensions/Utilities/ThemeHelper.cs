using System;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using ControlzEx.Theming;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// Sets the light / dark base colour and the accent colour scheme of the application or of one
    /// window through the ControlzEx theme manager, and whether the theme follows Windows.
    /// </summary>
    public static class ThemeHelper
    {
        private const string DmfScheme = "DMF";
        private const string OutlookScheme = "Outlook";
        private const string OfficeDarkScheme = "OfficeDark";
        private const string LegacyDmfScheme = "LegacyDMF";

        public static void SetLightThemeBaseColor(Window window) =>
            ThemeManager.Current.ChangeThemeBaseColor(window, ThemeManager.BaseColorLight);

        public static void SetDarkThemeBaseColor(Window window) =>
            ThemeManager.Current.ChangeThemeBaseColor(window, ThemeManager.BaseColorDark);

        public static void SetAppToLightThemeBaseColor() => SetAppBaseColor(ThemeManager.BaseColorLight);

        public static void SetAppToDarkThemeBaseColor() => SetAppBaseColor(ThemeManager.BaseColorDark);

        public static void SetAppToOutlookColors() => SetAppThemeColor(OutlookScheme);

        public static void SetAppToOfficeDarkColors() => SetAppThemeColor(OfficeDarkScheme);

        public static void SetAppToLegacyDmfColors() => SetAppThemeColor(LegacyDmfScheme);

        /// <summary>Applies a colour scheme by name; an unknown name takes the DMF colours.</summary>
        public static void SetAppThemeColor(string colorScheme)
        {
            if (Application.Current == null) return;
            ThemeManager.Current.ThemeSyncMode &= ~ThemeSyncMode.SyncWithAccent;
            ThemeManager.Current.ChangeThemeColorScheme(Application.Current, colorScheme ?? DmfScheme, AccentOf(colorScheme));
        }

        public static string GetCurrentSchemeColor() =>
            ThemeManager.Current.DetectTheme(Application.Current)?.ColorScheme ?? DmfScheme;

        public static ThemeSyncMode GetCurrentSyncMode() => ThemeManager.Current.ThemeSyncMode;

        public static void SetThemeSyncMode(ThemeSyncMode syncMode)
        {
            ThemeManager.Current.ThemeSyncMode = syncMode;
            ThemeManager.Current.SyncTheme();
        }

        /// <summary>Light or dark as Windows apps are set, with the DMF colours.</summary>
        public static void SyncThemeWithSystem()
        {
            SetAppThemeColor(DmfScheme);
            SetThemeSyncMode(ThemeSyncMode.SyncWithAppMode);
        }

        /// <summary>
        /// The user options hold no theme choice, so the theme follows the system with the DMF colours.
        /// </summary>
        public static void SetThemeColorFromUserOptions() => SyncThemeWithSystem();

        private static void SetAppBaseColor(string baseColor)
        {
            if (Application.Current == null) return;
            ThemeManager.Current.ThemeSyncMode &= ~ThemeSyncMode.SyncWithAppMode;
            ThemeManager.Current.ChangeThemeBaseColor(Application.Current, baseColor);
        }

        private static Color AccentOf(string colorScheme)
        {
            switch (colorScheme)
            {
                case OutlookScheme: return Color.FromRgb(0x00, 0x72, 0xC6);
                case OfficeDarkScheme: return Color.FromRgb(0x44, 0x44, 0x44);
                case LegacyDmfScheme: return Color.FromRgb(0x8C, 0x1D, 0x40);
                default: return Color.FromRgb(0x2B, 0x57, 0x9A);
            }
        }
    }

    /// <summary>The Windows 11 system backdrops (DWMWA_SYSTEMBACKDROP_TYPE values).</summary>
    public enum WindowBackdropType
    {
        None = 1,
        Mica = 2,
    }

    /// <summary>Sets the system backdrop of a window once it has a handle.</summary>
    public static class WindowBackdropManager
    {
        public static void SetBackdropType(Window window, WindowBackdropType suggestedBackdrop)
        {
            if (window == null) return;
            var handle = new WindowInteropHelper(window).Handle;
            if (handle == IntPtr.Zero)
            {
                window.SourceInitialized += (s, e) => SetBackdropType(window, suggestedBackdrop);
                return;
            }

            try
            {
                int value = (int)suggestedBackdrop;
                NativeMethods.DwmSetWindowAttribute(handle, 38, ref value, sizeof(int));
            }
            catch (Exception ex) when (ex is DllNotFoundException || ex is EntryPointNotFoundException)
            {
                DMFUtilities.Trace.WriteWarning(ex.Message);
            }
        }
    }
}
