/*
 * Loads an absolute URI string into a BitmapImage. The static Convert does the loading, and both
 * the binding entry point and GetImageUriForDpi delegate to it.
 */
using RallaVik.DMF.WPFExtensions.Utilities;
using System;
using System.Globalization;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace RallaVik.DMF.WPFExtensions
{
    internal class UriToBitmapImageConverter : OneWayConverter
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            string str = value as string;
            // A non-string bound value returns null without attempting a load.
            if (str == null)
            {
                return null;
            }

            return Convert(str);
        }

        public static BitmapImage Convert(string uri)
        {
            try
            {
                BitmapImage img = new BitmapImage();
                img.BeginInit();
                // OnLoad reads the whole image into memory during EndInit, so the source isn't
                // held open afterwards.
                img.CacheOption = BitmapCacheOption.OnLoad;
                // A relative or malformed URI throws here and ends in the catch, which returns
                // null.
                img.UriSource = new Uri(uri, UriKind.Absolute);

                img.EndInit();
                // A frozen image can be shared across threads. Freezing is skipped when the image
                // reports it can't be frozen.
                if (img.CanFreeze)
                {
                    img.Freeze();
                }
                return img;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                return null;
            }
        }

        public static BitmapImage GetImageUriForDpi(string uri, Visual visual)
        {
           // Resolves the DPI-specific URI first, then loads it, so failures at either step
           // surface as null from Convert.
           return Convert(ImageDpiUtility.GetImageUriForDpi(uri, visual));  
        }
    }
}
