/*
 * Turns a view mode value, plus an optional visual, into an image for a mode selector. Each known
 * mode maps to one fixed pack resource path, which goes through ImageDpiUtility.GetImageUriForDpi
 * together with the visual. The returned string is then loaded with
 * ImageDpiUtility.GetBitmapImage. Conversion is one-way only.
 */
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;
using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;

namespace RallaVik.DMF.WPFExtensions.Controls.ModeSelector
{
    public class ViewModeToImageConverter : IMultiValueConverter
    {
        #region Public methods

        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            ViewMode mode;

            var modeValue = values[0];
            // values[0] must be a boxed ViewMode. Anything else, including null or an unset
            // binding value, yields an empty string rather than null.
            if (modeValue is ViewMode)
            {
                mode = (ViewMode)modeValue;
            }
            else
            {
                return string.Empty;
            }

            Visual visual = null;
            // The visual is optional. With only one bound value it stays null and is still passed
            // on to the helper.
            if (values.Length > 1)
            {
                visual = values[1] as Visual;
            }

            string imageUri;
            switch (mode)
            {
                case ViewMode.Browse:
                    imageUri = ImageDpiUtility.GetImageUriForDpi(@"pack://application:,,,/RallaVik.DMF.WPFExtensions;component/Resources/Images/OpenSubsite_32x32.png", visual);
                    break;
                case ViewMode.Favorites:
                    imageUri = ImageDpiUtility.GetImageUriForDpi(@"pack://application:,,,/RallaVik.DMF.WPFExtensions;component/Resources/Images/AddFolderToFavorites_32x32.png", visual);
                    break;
                case ViewMode.Recents:
                    imageUri = ImageDpiUtility.GetImageUriForDpi(@"pack://application:,,,/RallaVik.DMF.WPFExtensions;component/Resources/Images/AnimationDuration_32x32.png", visual);
                    break;
                case ViewMode.Search:
                    imageUri = ImageDpiUtility.GetImageUriForDpi(@"pack://application:,,,/RallaVik.DMF.WPFExtensions;component/Resources/Images/GroupSearchScope_32x32.png", visual);
                    break;
                // A ViewMode value outside the four cases gets an empty URI, which the check below
                // turns into null.
                default:
                    imageUri = string.Empty;
                    break;
            }

            // Returns null when no mode matched or the helper returned an empty string, so
            // GetBitmapImage is only reached with a non-empty URI.
            if (string.IsNullOrEmpty(imageUri))
            {
                return null;
            }

            return ImageDpiUtility.GetBitmapImage(imageUri);
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            // An image can't be mapped back to a mode, so a reverse binding throws.
            throw new NotSupportedException();
        }

        #endregion
    }
}
