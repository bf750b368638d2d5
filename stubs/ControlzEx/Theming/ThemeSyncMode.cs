// Stand-in for ControlzEx.Theming.ThemeSyncMode (ControlzEx is not served): what a theme follows from the system.
using System;

namespace ControlzEx.Theming
{
    [Flags]
    public enum ThemeSyncMode
    {
        DoNotSync = 0,
        SyncWithAppMode = 1 << 0,
        SyncWithAccent = 1 << 1,
        SyncWithHighContrast = 1 << 2,
        SyncAll = SyncWithAppMode | SyncWithAccent | SyncWithHighContrast
    }
}
