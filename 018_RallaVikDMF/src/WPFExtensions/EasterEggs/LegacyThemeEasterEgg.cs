/*
 * Toggles the app between its current theme and a legacy color scheme with a legacy window and
 * taskbar icon. Switching to legacy saves the current sync mode and scheme color in fields, and
 * the next toggle restores them together with the normal logo, so calls must alternate on the same
 * instance and window. Exceptions from either step are logged as warnings rather than thrown.
 */
using System;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media.Imaging;
using System.Windows.Shell;
using ControlzEx.Theming;
using DMFUtilities;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.WPFExtensions.EasterEggs;

class LegacyThemeEasterEgg
{
    private bool _legacyThemeSet;
    ThemeSyncMode _resetSyncMode;
    string _resetThemeColor;

    /// <summary>
    /// Toggles between switching the DMF theme to the legacy theme and back
    /// </summary>
    /// <param name="window">Must be the main window of the app.</param>
    public void ToggleTheme(Window window)
    {
        try
        {
            if (_legacyThemeSet)
            {
                Reset(window);
                return;
            }

            SetToLegacyTheme(window);
        }
        catch (Exception ex)
        {
            Trace.WriteWarning(ex.ToString());
        }
    }

    private void SetToLegacyTheme(Window window)
    {
        // The flag is set before any theme call, so if a later step throws, the next toggle still
        // runs Reset.
        _legacyThemeSet = true;
        // Saved values are only meaningful while _legacyThemeSet is true; Reset reads them back.
        _resetSyncMode = ThemeHelper.GetCurrentSyncMode();
        _resetThemeColor = ThemeHelper.GetCurrentSchemeColor();
        ThemeHelper.SetAppToLegacyDmfColors();

        // The icon resource's handle is turned into one image that serves both as window icon and
        // as taskbar overlay.
        var imgSource = Imaging.CreateBitmapSourceFromHIcon(Properties.Resources.LegacyLogo.Handle, Int32Rect.Empty,
            BitmapSizeOptions.FromEmptyOptions());
        window.Icon = imgSource;
        window.TaskbarItemInfo = new TaskbarItemInfo
        {
            Overlay = imgSource
        };
    }

    private void Reset(Window window)
    {
        _legacyThemeSet = false;
        ThemeHelper.SetAppThemeColor(_resetThemeColor);
        ThemeHelper.SetThemeSyncMode(_resetSyncMode);

        var imgSource = Imaging.CreateBitmapSourceFromHIcon(Properties.Resources.DMFLogo.Handle, Int32Rect.Empty,
            BitmapSizeOptions.FromEmptyOptions());
        window.Icon = imgSource;
        window.TaskbarItemInfo = null;
    }
}
