using System;
using System.Windows;
using System.Windows.Media;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// DPI scale factors (1.0 = 96 DPI) of elements, the application and the system.
    /// </summary>
    public static class DpiHelper
    {
        public static double GetDpiScaleForElement(Visual element)
        {
            return element == null ? GetDpiScaleForApplication() : VisualTreeHelper.GetDpi(element).PixelsPerDip;
        }

        /// <summary>The scale of the application's main window, else of the primary screen.</summary>
        public static double GetDpiScaleForApplication()
        {
            var main = Application.Current?.MainWindow;
            if (main != null) return VisualTreeHelper.GetDpi(main).PixelsPerDip;

            try
            {
                using (var g = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)) return DpiToWpfDpiScale(g.DpiX);
            }
            catch (Exception)
            {
                return 1.0;
            }
        }

        /// <summary>A DPI value (96, 120, 144, ...) as a WPF scale factor.</summary>
        public static double DpiToWpfDpiScale(double dpi) => dpi > 0 ? dpi / 96.0 : 1.0;

        /// <summary>
        /// Scales an element (for example a context menu in its own pop-up root) by the part of the
        /// given DPI that WPF does not apply to it already.
        /// </summary>
        public static void UpdateLayoutTransform(FrameworkElement element, DpiScale dpi)
        {
            if (element == null || dpi.PixelsPerDip <= 0) return;
            var factor = dpi.PixelsPerDip / VisualTreeHelper.GetDpi(element).PixelsPerDip;
            element.LayoutTransform = Math.Abs(factor - 1) < 0.01 ? Transform.Identity : new ScaleTransform(factor, factor);
        }
    }

    /// <summary>The DPI scale of one window.</summary>
    public class WindowDpiHelper
    {
        private readonly Window _window;

        public WindowDpiHelper(Window window)
        {
            _window = window;
        }

        public double GetDpiScale() => DpiHelper.GetDpiScaleForElement(_window);
    }
}
