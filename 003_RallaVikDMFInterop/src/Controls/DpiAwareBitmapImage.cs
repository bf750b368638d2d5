/*
 * Image that picks a source URI from the display's pixels-per-dip and loads it as a BitmapImage.
 * It does this once at initialization and again on every DPI change. A missing higher-resolution
 * URI falls back step by step to the next lower one, ending at UriSource. The URI properties are
 * plain properties, so changing one later has no effect until the next DPI change.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace RallaVik.DMF.Interop.Controls
{
  public class DpiAwareBitmapImage : Image
  {
    public Uri UriSource { get; set; }
    public Uri UriSource2x { get; set; }
    public Uri UriSource3x { get; set; }
    public Uri UriSource4x { get; set; }

    protected override void OnInitialized(EventArgs e)
    {
      base.OnInitialized(e);
      UpdateImageSource(VisualTreeHelper.GetDpi(this));
    }

    protected override void OnDpiChanged(DpiScale oldDpi, DpiScale newDpi)
    {
      base.OnDpiChanged(oldDpi, newDpi);
      UpdateImageSource(newDpi);
    }

    private void UpdateImageSource(DpiScale scale)
    {
      int scaleFactor = GetDpiScaleFactor(scale);
      Uri uriSource = GetUriSource(scaleFactor);

      // With no URI at any level, the image is cleared rather than left showing the previous
      // bitmap.
      if (uriSource == null)
      {
        Source = null;
        return;
      }
      var bmp = new BitmapImage();
      bmp.BeginInit();
      bmp.UriSource = uriSource;
      bmp.EndInit();

      Source = bmp;
    }

    private Uri GetUriSource(int scaleFactor)
    {
      if (scaleFactor == 4)
        return GetUriSource4x();
      if (scaleFactor == 3)
        return GetUriSource3x();
      if (scaleFactor == 2)
        return GetUriSource2x();

      return UriSource;
    }

    private Uri GetUriSource2x()
    {
      return UriSource2x ?? UriSource;
    }

    private Uri GetUriSource3x()
    {
      return UriSource3x ?? GetUriSource2x();
    }

    private Uri GetUriSource4x()
    {
      return UriSource4x ?? GetUriSource3x();
    }
    

    /// <summary>
    /// Only the horizontal scale is read, and each threshold is exclusive: 1.0 gives 1, 1.5 and 2.0
    /// give 2, 2.25 gives 3, and anything above 3.0 gives 4.
    /// </summary>
    private static int GetDpiScaleFactor(DpiScale scale)
    {
      double xScale = scale.PixelsPerDip;

      if (xScale > 3.0)
        return 4;
      if (xScale > 2.0)
        return 3;
      if (xScale > 1.0)
        return 2;

      return 1;
    }
  }
}
