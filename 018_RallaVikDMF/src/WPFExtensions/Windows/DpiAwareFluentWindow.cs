using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using ControlzEx.Theming;
using Fluent;
using RallaVik.DMF.WPFExtensions.EasterEggs;
using RallaVik.DMF.WPFExtensions.Interfaces;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>
    /// A custom <see cref="RibbonWindow"/> that is aware of the current DPI scale
    /// and triggers events when the DPI changes allowing windows to redraw accordingly.
    /// </summary>
    public class DpiAwareFluentWindow : RibbonWindow, IDpiAware, INotifyPropertyChanged
    {
        private readonly WindowDpiHelper _dpiHelper;
        /// <summary>
        /// Null until first read or a DPI change. The getter then fills it from the helper and
        /// raises PropertyChanged.
        /// </summary>
        private double? _currentDpiScale;
        
        private Image _iconImage;
        private int _easterEggCount;

        /// <summary>
        /// Event that the value of a property has changed.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// A DPI scale to be used with additional DrawingState objects to apply scaling as needed.
        /// </summary>
        public double CurrentDpiScale
        {
            get
            {
                if (_currentDpiScale != null)
                {
                    return (double) _currentDpiScale;
                }

                _currentDpiScale = _dpiHelper.GetDpiScale();
                OnPropertyChanged();
                return (double) _currentDpiScale;
            }
            private set
            {
                _currentDpiScale = value;
                OnPropertyChanged();
            }
        }

        private readonly LegacyThemeEasterEgg _themeEasterEgg = new LegacyThemeEasterEgg();

        /// <summary>
        /// Default constructor.
        /// </summary>
        public DpiAwareFluentWindow()
        {
            _dpiHelper = new WindowDpiHelper(this);

            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            // Every derived window is held to at least 300 by 300 device-independent units.
            MinHeight = 300;
            MinWidth = 300;
            
            // Window Background styling, since enabling window backdrops, the window needs to have transparency enabled
            // which removes the background window color.
            WindowBackdropManager.SetBackdropType(window: this, suggestedBackdrop: WindowBackdropType.None);
            // With no backdrop, the background is set by resource reference so it tracks theme
            // changes.
            SetResourceReference(BackgroundProperty , "Dmf.Brushes.WindowBackground");
            
            Loaded += OnLoaded;
        }

        private static bool IsIconImage(Image image)
        {
            return image?.Name == "PART_Icon";
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // Unsubscribing first makes the icon lookup run once, even if Loaded fires again.
            Loaded -= OnLoaded;
            
            // The icon is found by the template part name PART_Icon. If it is absent, no click
            // handler is attached and Closed is not hooked.
            if (!VisualHelper.TryGetChildWhere<Image>(parentElement: this, predicate: IsIconImage, result: out var img))
            {
                return;
            }

            _iconImage = img;
            _iconImage.PreviewMouseDown += IconImage_OnPreviewMouseDown;
            // Closed is only hooked when a handler was attached, so OnClosed always has something
            // to detach.
            Closed += OnClosed;
        }

        private void OnClosed(object sender, EventArgs e)
        {
            if (_iconImage == null)
            {
                return;
            }

            _iconImage.PreviewMouseDown -= IconImage_OnPreviewMouseDown;
        }

        private void IconImage_OnPreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            _easterEggCount++;
            // Every third press toggles the theme and resets the count. For example, presses one
            // and two pass through, and press three is marked handled.
            if (_easterEggCount < 3)
            {
                return;
            }

            _easterEggCount = 0;
            e.Handled = true;
            _themeEasterEgg.ToggleTheme(this);
        }

        /// <inheritdoc />
        protected override void OnDpiChanged(DpiScale oldDpi, DpiScale newDpi)
        {
            CurrentDpiScale = newDpi.PixelsPerDip;
            base.OnDpiChanged(oldDpi, newDpi);
        }

        /// <inheritdoc />
        protected override void OnThemeManagerThemeChanged(object sender, ThemeChangedEventArgs e)
        {
            // Change theme is triggered for all windows, but only applies to a _window instance, this intercepts
            // that event and stops it dependent on the sender, which should be this windows.
            if (e.Target is Window && e.Target != this) 
            {
                return;
            }

            base.OnThemeManagerThemeChanged(sender, e);
        }

        /// <summary>
        /// Triggers PropertyChanged uses the property this is called from automatically
        /// if the caller member name is not provided.
        /// </summary>
        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
