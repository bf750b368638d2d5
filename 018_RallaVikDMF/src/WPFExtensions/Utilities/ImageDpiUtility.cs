using System;
using System.Collections.Concurrent;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// Picks the image for a DPI scale: an image named "Name_16x16.png" has larger copies named by
    /// their pixel size ("Name_24x24.png" for 150 %, "Name_32x32.png" for 200 %); the largest
    /// copy up to the scale that is there is taken, else the image itself.
    /// </summary>
    public static class ImageDpiUtility
    {
        public const string AbsoluteResourceImageDirectory =
            "pack://application:,,,/RallaVik.DMF.WPFExtensions;component/Resources/Images";

        private static readonly Regex SizeSuffix = new Regex(@"_(\d+)x(\d+)(\.\w+)$");
        private static readonly ConcurrentDictionary<string, bool> Exists = new ConcurrentDictionary<string, bool>();

        public static string GetImageUriForDpi(string uri, Visual visual) =>
            GetImageUriForDpi(uri, DpiHelper.GetDpiScaleForElement(visual));

        public static string GetImageUriForDpi(string uri, double dpiScale)
        {
            var match = string.IsNullOrEmpty(uri) ? Match.Empty : SizeSuffix.Match(uri);
            if (!match.Success || dpiScale <= 1.0) return uri;

            int width = int.Parse(match.Groups[1].Value), height = int.Parse(match.Groups[2].Value);
            foreach (var scale in new[] { 2.0, 1.75, 1.5, 1.25 })
            {
                if (scale > dpiScale + 0.001) continue;
                var candidate = uri.Substring(0, match.Index) + string.Format(CultureInfo.InvariantCulture, "_{0}x{1}{2}",
                    (int)Math.Round(width * scale), (int)Math.Round(height * scale), match.Groups[3].Value);
                if (Exists.GetOrAdd(candidate, ResourceExists)) return candidate;
            }

            return uri;
        }

        public static BitmapImage GetBitmapImageForDpi(string uri, double dpiScale) =>
            GetBitmapImage(GetImageUriForDpi(uri, dpiScale));

        public static BitmapImage GetBitmapImage(string uri) => UriToBitmapImageConverter.Convert(uri);

        private static bool ResourceExists(string uri)
        {
            try
            {
                return uri.StartsWith("pack:", StringComparison.OrdinalIgnoreCase)
                    ? Application.GetResourceStream(new Uri(uri)) != null
                    : System.IO.File.Exists(new Uri(uri).LocalPath);
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
