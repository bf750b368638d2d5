/*
 * Picks an icon for a content type template. Folders and document sets get fixed 16x16 images,
 * templates with a URL get an icon chosen from that URL, and everything else falls back to a
 * new-file image. Fixed paths pass through ImageDpiUtility.GetImageUriForDpi with the visual, so
 * those branches return a URI string, while the template-URL branch returns whatever
 * FileIconUtility gives.
 */
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.SharePoint.Types.DocumentGeneration;
using System;
using System.Globalization;
using System.Windows.Media;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// This converter takes a content type template and determines the appropriate image source for it.
    /// </summary>
    public class CreateDocumentImageSourceConverter : OneWayMultiConverter
    {
        #region Constants

        private const string ImageDirectory = @"pack://application:,,,/RallaVik.DMF.WPFExtensions;component/Resources/Images";

        #endregion

        #region Public methods

        public override object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            // This default is kept when the template is null, has no TemplateUrl, or an exception
            // is caught before a branch assigns.
            string result = ImageDirectory + @"/FileNew_16x16.png";

            var contentType = values[0] as ContentTypeTemplate;
            // values[1] becomes null when it isn't a Visual and is passed on as null.
            Visual visual = values[1] as Visual;
            try
            {
                if (contentType != null)
                {
                    ContentTypeTemplate item = contentType;
                    // Order matters: IsFolder wins over IsDocumentSet, and both win over
                    // TemplateUrl. So a folder that also has a template URL still gets the folder
                    // image.
                    if (item.IsFolder)
                    {
                        result = ImageDirectory + @"/NewFolder_16x16.png";
                    }
                    else if (item.IsDocumentSet)
                    {
                        result = ImageDirectory + @"/DocumentSet_16x16.png";
                    }
                    else if (!string.IsNullOrEmpty(item.TemplateUrl))
                    {
                        return FileIconUtility.GetIconForFilename(item.TemplateUrl, visual);
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are traced and swallowed, and result keeps whichever path it held when
                // the exception was thrown.
                DMFUtilities.Trace.WriteError(string.Format("Exception in {0} converter: {1}", nameof(CreateDocumentImageSourceConverter), ex));
            }

            return ImageDpiUtility.GetImageUriForDpi(result, visual);
        }
        #endregion  
    }
}
