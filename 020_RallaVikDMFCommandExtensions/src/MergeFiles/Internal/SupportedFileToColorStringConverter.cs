/*
 * WPF value converter that colours list entries: a LocalFile whose Name FileHelper reports as not
 * mergeable to PDF maps to "Blue", a mergeable one maps to an empty string, and any other value
 * maps to null. Converting back is not supported.
 */
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.CommandExtensions.MergeFiles.Model;
using System;
using System.Windows.Data;

namespace RallaVik.DMF.CommandExtensions.MergeFiles.Internal
{
    /// <summary>
    /// Converts file model to color
    /// </summary>
    internal class SupportedFileToColorStringConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (!(value is LocalFile localFile))
            {
                return null;
            }

            if (!FileHelper.CanBeMergedToPDF(localFile.Name))
            {
                return "Blue";
            }

            return string.Empty;
        }
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
