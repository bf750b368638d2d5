using RallaVik.DMF.WPFExtensions.Utilities;
using System;
using System.Globalization;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// This converter takes resousrce URI and converts it into resource URI based on the dots per inch (DPI).
    /// </summary>
    public class ImageDpiConverter : OneWayConverter
    {
        #region Overrides

        /// <summary>
        /// The base image URI comes from the converter parameter, while the bound value supplies
        /// the Visual used for DPI.
        /// </summary>
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                var uri = parameter as string;
                // A null, empty or whitespace parameter is passed back as is rather than resolved.
                if (string.IsNullOrWhiteSpace(uri))
                {
                    return parameter;
                }

                return ImageDpiUtility.GetImageUriForDpi(uri, value as System.Windows.Media.Visual);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(string.Format("Error occurred in {0}:\r\n{1}", nameof(ImageDpiConverter), ex));
                // Returning null leaves the binding without an image instead of letting the
                // exception reach the binding engine.
                return null;
            }
        }
        #endregion
    }
}
