// Stand-in for Fluent.RibbonWindow (Fluent.Ribbon is not served): a plain WPF window that follows
// ControlzEx theme changes made for the whole application by taking the new theme into its own resources.
using System;
using System.Windows;
using ControlzEx.Theming;

namespace Fluent
{
    public class RibbonWindow : Window
    {
        public RibbonWindow()
        {
            ThemeManager.Current.ThemeChanged += OnThemeManagerThemeChanged;
            Closed += (s, e) => ThemeManager.Current.ThemeChanged -= OnThemeManagerThemeChanged;
        }

        protected virtual void OnThemeManagerThemeChanged(object sender, ThemeChangedEventArgs e)
        {
            if (e.Target is Application && e.NewTheme != null)
            {
                ThemeManager.Current.ChangeTheme(this, e.NewTheme);
            }
        }
    }
}
