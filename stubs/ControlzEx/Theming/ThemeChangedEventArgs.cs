// Stand-in for ControlzEx.Theming.ThemeChangedEventArgs (ControlzEx is not served).
using System;

namespace ControlzEx.Theming
{
    public class ThemeChangedEventArgs : EventArgs
    {
        public ThemeChangedEventArgs(object target, Theme oldTheme, Theme newTheme)
        {
            Target = target;
            OldTheme = oldTheme;
            NewTheme = newTheme;
        }

        /// <summary>The Application or FrameworkElement whose theme changed.</summary>
        public object Target { get; }

        public Theme OldTheme { get; }

        public Theme NewTheme { get; }
    }
}
