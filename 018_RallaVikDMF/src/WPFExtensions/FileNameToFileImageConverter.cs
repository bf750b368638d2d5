/*
 * Maps a bound file name and a visual to a file-type icon through
 * FileIconUtility.GetIconForFilename.
 */
using RallaVik.DMF.WPFExtensions.Utilities;
using System;
using System.Globalization;
using System.Windows.Media;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// This converter takes files name and determine the appropriate image source based on the file extenstion.
    /// </summary>
    public class FileNameToFileImageConverter : OneWayMultiConverter
    {

        #region Public methods

        public override object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            // Each missing input returns null instead of throwing: a null array, fewer than two
            // values, a non-string name, or a non-Visual second value. For example, { "a.docx",
            // null } returns null without any icon lookup.
            if (values == null)
            {
                return null;
            }

            if (values.Length < 2)
            {
                return null;
            }

            var fileName = values[0] as string;
            if (fileName == null)
            {
                return null;
            }

            Visual visual = values[1] as Visual;
            if (visual == null)
            {
                return null;
            }

            return FileIconUtility.GetIconForFilename(fileName, visual);
        }
        #endregion  
    }
}
