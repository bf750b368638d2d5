/*
 * Splash window that fills its title text, its window title and its header artwork from
 * application settings when the window source is initialised. Blank title settings fall back to
 * fixed strings. The header setting is parsed as XAML, and its child elements are moved into the
 * first Canvas found directly inside SplashHeaderCanvas. Any failure while building the header is
 * swallowed, so the default header stays in place. Mouse handlers let the user drag, minimise or
 * cancel the window, and App reads IsCanceled when the window closes.
 */
using System.IO;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Xml;
using System.Xml.Linq;
using System.Linq;
using RallaVik.DMF.Explorer.Properties;

using System;

namespace RallaVik.DMF.Explorer
{
    public partial class SplashWindow : Window
    {
        /// <summary>
        /// Read by App's Closed handler to tell a user cancel apart from a programmatic close.
        /// </summary>
        public bool IsCanceled { get; set; } = false;

        public SplashWindow()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Runs once the window handle exists and before the window first renders, so the named
        /// elements from InitializeComponent are already available.
        /// </summary>
        protected override void OnSourceInitialized(EventArgs e)
        {
            base.OnSourceInitialized(e);
            SetSplashWindowTitle();
            SetWindowTitle();
            SetSplashHeaderContent();
        }

        private void SetSplashWindowTitle()
        {
            var configuredSplashTitle = Settings.Default.SplashWindowTitle;
            var splashTitle = string.IsNullOrWhiteSpace(configuredSplashTitle) ? "DMS Explorer" : configuredSplashTitle;

            // If the template has no element with this name, FindName gives null and the title
            // text is left unchanged.
            if (FindName("SplashTitleTextBlock") is TextBlock splashTitleTextBlock)
            {
                splashTitleTextBlock.Text = splashTitle;
            }
        }

        private void SetWindowTitle()
        {
            var configuredWindowTitle = Settings.Default.ApplicationTitle;
            var windowTitle = string.IsNullOrWhiteSpace(configuredWindowTitle) ? "RallaVik DMS Explorer" : configuredWindowTitle;

            Title = windowTitle;
        }

        private void SetSplashHeaderContent()
        {
            try
            {
                var splashHeaderContent = Settings.Default.SplashHeaderContent;
                if (string.IsNullOrWhiteSpace(splashHeaderContent))
                {
                    return;
                }

                using (var stringReader = new StringReader(splashHeaderContent))
                using (var xmlReader = XmlReader.Create(stringReader))
                {
                    // The parsed root must be a Canvas; any other root, or a missing
                    // SplashHeaderCanvas, leaves the header untouched.
                    if (XamlReader.Load(xmlReader) is not Canvas configuredHeaderCanvas || SplashHeaderCanvas == null)
                    {
                        return;
                    }

                    Canvas? headerCanvas = null;
                    // Only direct children are searched, and the first Canvas found becomes the
                    // target.
                    foreach (var child in SplashHeaderCanvas.Children)
                    {
                        if (child is Canvas canvas)
                        {
                            headerCanvas = canvas;
                            break;
                        }
                    }

                    if (headerCanvas == null)
                    {
                        return;
                    }

                    headerCanvas.Children.Clear();

                    // ToList takes a snapshot because the loop removes from the collection it
                    // reads. Each child is removed from its parsed parent before Add, since a WPF
                    // element cannot have two parents.
                    foreach (var child in configuredHeaderCanvas.Children.Cast<UIElement>().ToList())
                    {
                        configuredHeaderCanvas.Children.Remove(child);
                        headerCanvas.Children.Add(child);
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        private void Splash_OnMouseDown(object sender, MouseButtonEventArgs e)
        {
            // Only the left button starts a drag, because DragMove needs the left mouse button to
            // be held down.
            if (e.ChangedButton == MouseButton.Left)
            {
                DragMove();
            }
        }

        private void Minimize_OnClick(object sender, RoutedEventArgs e)
        {
            WindowState = WindowState.Minimized;
        }

        private void Cancel_OnClick(object sender, RoutedEventArgs e)
        {
            // The flag is set before Close so the Closed handler in App already sees it.
            IsCanceled = true;
            Close();
        }
    }
}
