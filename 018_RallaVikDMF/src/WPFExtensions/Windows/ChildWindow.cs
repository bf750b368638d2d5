using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using ControlzEx.Theming;
using RallaVik.DMF.WPFExtensions.Interfaces;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs;
using CancelEventArgs = System.ComponentModel.CancelEventArgs;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>
    /// Adds some child window style to a window.
    /// </summary>
    public class ChildWindow : Window, INotifyPropertyChanged, IDpiAware
    {
        /// <summary>
        /// The stream backs the Icon bitmap and is kept open for the window's lifetime. OnClosed
        /// clears Icon first, then closes it.
        /// </summary>
        private MemoryStream _iconStream;

        /// <summary>
        /// The ability to minimize the window. Defaults to true.
        /// </summary>
        protected bool CanMinimize
        {
            get => (bool)GetValue(CanMinimizeProperty);
            set => SetValue(CanMinimizeProperty, value);
        }

        /// <summary>
        /// Whether or not the window can maximize. Defaults to true.
        /// </summary>
        protected bool CanMaximize
        {
            get => (bool)GetValue(CanMaximizeProperty);
            set => SetValue(CanMaximizeProperty, value);
        }
        
        //NOTE: This is required due to binding to the DrawingState when no windows are open.

        private readonly WindowDpiHelper _dpiHelper;
        /// <summary>
        /// Null until first read or until a DPI change. The getter then fills it from the helper.
        /// </summary>
        private double? _currentDpiScale;
        
        /// <summary>
        /// This is only bound to by classes that extend this window that then
        /// are used as a DataContext for the DrawingState property.
        /// </summary>
        public double CurrentDpiScale
        {
            get
            {
                if (_currentDpiScale != null)
                {
                    return (double)_currentDpiScale;
                }

                // The first read computes the scale and raises PropertyChanged from inside the
                // getter, so bindings see a value even before any DPI change.
                _currentDpiScale = _dpiHelper.GetDpiScale();
                OnPropertyChanged();
                return (double)_currentDpiScale;
            }
            private set
            {
                _currentDpiScale = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Registered as attached, so the change callbacks may receive non-Window objects and must
        /// type-check them.
        /// </summary>
        public static readonly DependencyProperty CanMinimizeProperty = DependencyProperty.RegisterAttached(
            "CanMinimize",
            typeof(bool),
            typeof(ChildWindow),
            new PropertyMetadata(
                true,
                OnCanMinimizeChanged)
        );

        public static readonly DependencyProperty CanMaximizeProperty = DependencyProperty.RegisterAttached(
            "CanMaximize",
            typeof(bool),
            typeof(ChildWindow),
            new PropertyMetadata(
                true,
                OnCanMaximizeChanged)
        );

        /// <summary>
        /// Event that the value of a property has changed.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Default constructor.
        /// </summary>
        public ChildWindow()
        {
            // Created before anything can read CurrentDpiScale, which depends on it.
            _dpiHelper = new WindowDpiHelper(this);

            WindowStartupLocation = WindowStartupLocation.CenterOwner;
        }

        /// <summary>
        /// Sets the style of the window.
        /// </summary>
        private void SetWindowStyle()
        {
            // Minimize is also disabled when the window has no taskbar entry, whatever CanMinimize
            // says.
            if (!CanMinimize
                || !ShowInTaskbar)
            {
                // Disable minimize button
                WindowHelper.DisableMinimize(window: this);
            }
            else
            {
                // Enable minimize button
                WindowHelper.EnableMinimize(window: this);
            }

            // A NoResize window never gets a maximize button, even with CanMaximize true.
            if (!CanMaximize
                || ResizeMode == ResizeMode.NoResize)
            {
                // Disable maximize button
                WindowHelper.DisableMaximize(window: this);
            }
            else
            {
                // Enable maximize button
                WindowHelper.EnableMaximize(window: this);
            }
        }

        /// <summary>
        /// Sets the theme of the window to match the current theme.
        /// </summary>
        private void SetTheme()
        {
            ThemeHelper.SetLightThemeBaseColor(window: this);
            // A resource reference rather than a fixed brush, so the background follows later
            // theme changes.
            SetResourceReference(BackgroundProperty, "Fluent.Ribbon.Brushes.White");
            SetTitleBarColors();
        }

        /// <summary>
        /// Sets the window title bar colors to match the Fluent theme.
        /// </summary>
        private void SetTitleBarColors()
        {
            // If either brush is missing or is not a solid colour, the title bar is left with its
            // current colours.
            if (TryFindResource("Fluent.Ribbon.Brushes.White") is not SolidColorBrush backgroundBrush
                || TryFindResource("Fluent.Ribbon.Brushes.Black") is not SolidColorBrush foregroundBrush)
            {
                return;
            }

            // DetectTheme may return null, which is treated as not dark.
            bool isDarkTheme = ThemeManager.Current.DetectTheme(this)?.BaseColorScheme ==
                               ThemeManager.BaseColorDark;
            WindowHelper.SetTitleBarColors(this,
                                           backgroundBrush.Color,
                                           foregroundBrush.Color,
                                           isDarkTheme);
        }

        /// <summary>
        /// Sets the window icon.
        /// </summary>
        private void SetIcon()
        {
            // This is a workaround for the issue where the icon is in a file causes it to be locked.
            // In this case the icon does not need to be released until the application is closed.
            _iconStream = DmfIconUtility.GetIconStream();
            Icon = BitmapFrame.Create(_iconStream);
        }

        /// <inheritdoc cref="Window.OnCreateAutomationPeer"/>
        protected override AutomationPeer OnCreateAutomationPeer()
        {
            return new DMFWindowAutomationPeer(this);
        }

        /// <inheritdoc cref="Window.OnSourceInitialized"/>
        protected override void OnSourceInitialized(EventArgs e)
        {
            // Styling runs after the base call, the first point where the window handle exists.
            // This reapplies any CanMinimize or CanMaximize values set earlier.
            base.OnSourceInitialized(e);

            SetTheme();
            SetWindowStyle();
            SetIcon();
        }

        /// <summary>
        /// Triggered when the CanMinimize property changes value.
        /// </summary>
        private static void OnCanMinimizeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is not Window window)
            {
                return;
            }

            // Unlike SetWindowStyle, this callback ignores ShowInTaskbar and ResizeMode. A later
            // change to true re-enables the button regardless of them.
            if (e.NewValue is true)
            {
                WindowHelper.EnableMinimize(window);
            }
            else
            {
                WindowHelper.DisableMinimize(window);
            }
        }

        /// <summary>
        /// Triggered when the CanMaximize property changes value.
        /// </summary>
        private static void OnCanMaximizeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is not Window window)
            {
                return;
            }

            if (e.NewValue is true)
            {
                WindowHelper.EnableMaximize(window);
            }
            else
            {
                WindowHelper.DisableMaximize(window);
            }
        }

        /// <inheritdoc cref="Window.OnClosed"/>
        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);
            // The icon is detached before its backing stream is closed.
            Icon = null;

            if (_iconStream == null)
            {
                return;
            }

            _iconStream.Close();
            _iconStream.Dispose();
            // Nulling the field makes a repeated OnClosed a no-op.
            _iconStream = null;
        }

        /// <summary>
        /// Triggers PropertyChanged uses the property this is called from automatically
        /// if the caller member name is not provided.
        /// </summary>
        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Called when the DPI of the window changes.
        /// </summary>
        protected override void OnDpiChanged(DpiScale oldDpi, DpiScale newDpi)
        {
            // Setting the property raises PropertyChanged, so bound drawing states rescale before
            // the base handler runs.
            CurrentDpiScale = newDpi.PixelsPerDip;
            base.OnDpiChanged(oldDpi, newDpi);
        }
    }
}
