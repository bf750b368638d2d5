using System;
using System.Windows;
using System.Windows.Media;
using RallaVik.DMF.WPFExtensions.Interfaces;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.WPFExtensions.Controls
{
    /// <summary>
    /// Provides higher resolution details based on the dpi of the target container, which is determined
    /// by locating the window this image is placed within..  Finds IDpiAware.CurrentDpiScale property first,
    /// and if not returns Matrix.M11 from PresentationSource.FromVisual(target)
    /// </summary>
    public class DpiAwareImage : System.Windows.Controls.Image
    {
        /// <summary>
        /// a dependency property that determines whether or not the image should be returned from something other than an ImageUri
        /// </summary>
        private static DependencyProperty UseWindowsFileIconProperty { get; } = DependencyProperty.Register(nameof(UseWindowsFileIcon), typeof(bool), 
                                                                                                            typeof(DpiAwareImage),
                                                                                                            new FrameworkPropertyMetadata(false));

        
        /// <summary>
        /// the internal reference to the dpi scale
        /// </summary>
        private double _dpiScale;

        /// <summary>
        /// A dependency property used to determine the source of an image is from a WindowsFileIcon
        /// </summary>
        public bool UseWindowsFileIcon
        {
            get => (bool)GetValue(UseWindowsFileIconProperty);
            set => SetValue(UseWindowsFileIconProperty, value);
        }

        /// <summary>
        /// image path to lower dpi image source
        /// </summary>
        private static DependencyProperty ImageUriProperty { get; } = DependencyProperty.Register(nameof(ImageUri), typeof(string), typeof(DpiAwareImage), 
                                                                                                  new FrameworkPropertyMetadata(string.Empty));

        /// <summary>
        /// path to lower dpi version of the image source
        /// </summary>
        public string ImageUri
        {
            get => (string) GetValue(ImageUriProperty);
            set => SetValue(ImageUriProperty, value);
        }

        /// <summary>
        /// Cached once positive: first from the nearest IDpiAware ancestor, otherwise from
        /// DpiHelper. A zero or negative result is not cached, so the lookup repeats on the next
        /// read. Only OnDpiChanged replaces a cached value.
        /// </summary>
        private double DpiScale
        {
            get
            {
                if (_dpiScale > 0)
                {
                    return _dpiScale;
                }

                if (VisualHelper.TryGetParentWhere(this, d=> d is IDpiAware, out DependencyObject ancestor))
                {
                    IDpiAware aware = ancestor as IDpiAware;
                    if (aware != null)
                    {
                        _dpiScale = aware.CurrentDpiScale;
                        return _dpiScale;
                    }
                }

                _dpiScale = DpiHelper.GetDpiScaleForElement(this);
                return _dpiScale;
            }
        }

        /// <summary>
        /// image file dpi helper constructor
        /// </summary>
        public DpiAwareImage()
        {
            Loaded += OnLoaded;
        }

        /// <summary>
        /// handle loaded event, when tree and visuals are loaded and warm in memory.  To generate image and
        /// dpi
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // Detached so the source is built only on the first load, not on later reloads of the
            // same element.
            Loaded -= OnLoaded;
            // The chosen bitmap is still resampled to the layout size, so high-quality scaling
            // keeps it sharp.
            RenderOptions.SetBitmapScalingMode(this, BitmapScalingMode.HighQuality);
            UpdateSource(DpiScale);
        }

        /// <summary>
        /// Internal method for handling UI changes
        /// </summary>
        /// <param name="dpiScale"></param>
        private void UpdateSource(double dpiScale)
        {
            // An empty or whitespace path clears the image rather than attempting a load.
            if (string.IsNullOrWhiteSpace(ImageUri))
            {
                Source = null;
                return;
            }

            // A failed load is logged as a warning, not thrown, and Source keeps its previous
            // value.
            try
            {
                // Either the flag or the "WindowsFileIcon:" prefix selects the file-icon path. The
                // full ImageUri, prefix included, is passed on.
                if (UseWindowsFileIcon || ImageUri.StartsWith("WindowsFileIcon:"))
                {
                    Source = FileIconUtility.GetIconForFilename(ImageUri, dpiScale);
                }
                else
                {
                    Source = ImageDpiUtility.GetBitmapImageForDpi(ImageUri, dpiScale);
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning($"Exception occurred while trying ot update source for ImageUri '{ImageUriProperty.Name}' with {UseWindowsFileIconProperty.Name}:{UseWindowsFileIcon}.  {ex}");

            }
        }


        /// <summary>
        /// responds to dpi changed event, when DPI related events are created
        /// </summary>
        /// <param name="oldDpi"></param>
        /// <param name="newDpi"></param>
        protected override void OnDpiChanged(DpiScale oldDpi, DpiScale newDpi)
        {
            base.OnDpiChanged(oldDpi, newDpi);
            // PixelsPerDip is 1.5 at 144 DPI (144 / 96). Caching it here makes later ImageUri
            // changes use the new scale.
            _dpiScale = newDpi.PixelsPerDip;
            UpdateSource(_dpiScale);
        }

        /// <summary>
        /// overides OnPropertyChanged method
        /// </summary>
        /// <param name="e">property changed arguments</param>
        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);
            // Only ImageUri changes reload. A change to UseWindowsFileIcon takes effect at the
            // next reload.
            if (e.Property == ImageUriProperty)
            {
                UpdateSource(DpiScale);
            }
            
        }
    }
}
