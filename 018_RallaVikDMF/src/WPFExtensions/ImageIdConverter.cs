/*
 * Maps a FileListItem to an image URI string for list display, chosen by the binding parameter.
 * "DocIcon" gives the item's main icon and "OverlayIcon" a small status overlay. Folder-like items
 * use fixed images from the resource image directory, and other items get a URI from
 * FileIconUtility based on the file name. Any other input or parameter gives an empty string, as
 * does a thrown exception, which is logged as a warning.
 */
using System;
using System.Globalization;
using DMFUtilities;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.WPFExtensions
{
    public class ImageIdConverter : OneWayConverter
    {
        /// <summary>
        /// Expression-bodied, so the directory is read from ImageDpiUtility on every access.
        /// </summary>
        private static string ImageDirectory => ImageDpiUtility.AbsoluteResourceImageDirectory;

        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                var item = value as FileListItem;
                if (item == null)
                {
                    return string.Empty;
                }

                switch (parameter != null ? parameter.ToString() : null)
                {
                    case "DocIcon":
                        return GetFileOrFolderIconUri(item);
                    case "OverlayIcon":
                        return GetOverlayIconUri(item);
                    default:
                        return string.Empty;
                }
            }
            catch (Exception e)
            {
                Trace.WriteWarning(e.ToString());
                return string.Empty;
            }
        }

        private static string GetFileOrFolderIconUri(FileListItem item)
        {
            // Folder, OneNote and document-set items return their fixed image; everything else
            // falls through to a file-type icon.
            var folderUri = GetFolderIconUri(item);
            if (!string.IsNullOrWhiteSpace(folderUri))
            {
                return folderUri;
            }

            var fileName = item.GetLinkItemFilename();
            // A link whose file name has no extension uses a placeholder ".url" name, so the icon
            // lookup still gets an extension. For example, a link named "Report" gets the .url
            // icon.
            fileName = item.IsLink && string.IsNullOrWhiteSpace(System.IO.Path.GetExtension(fileName))
                ? "dummyFilename.url"
                : fileName;

            return FileIconUtility.CreateFileUri(fileName);
        }

        private static string GetFolderIconUri(FileListItem fileItem)
        {
            // Upper-cased first, so base icon names match in any case; unknown names return empty,
            // which sends the caller to the file-icon path.
            switch (fileItem.GetBaseIconName().ToUpperInvariant())
            {
                case "ONENOTE":
                    return ImageDirectory + "/OneNote_16x16.png";
                case "FOLDER":
                    return ImageDirectory + "/Folder_16x16.png";
                case "DOCSET":
                    return ImageDirectory + "/DocumentSet_16x16.png";
                default:
                    return string.Empty;
            }
        }

        private static string GetOverlayIconUri(FileListItem fileItem)
        {
            // Overlay names are compared exactly, and some are accepted with or without a ".png"
            // suffix. Items with no matching overlay get the link overlay if they are links,
            // otherwise nothing.
            switch (fileItem.GetIconOverlay())
            {
                case "checkoutoverlay":
                    return ImageDirectory + "/Checkout_16x16.png";
                case "recordoverlay":
                case "lockoverlay":
                case "lockoverlay.png":
                    return ImageDirectory + "/LockOverlay_16x16.png";
                case "uniquepermoverlay":
                case "uniquepermoverlay.png":
                    return ImageDirectory + "/KeyOverlay_16x16.png";
                default:
                    return fileItem.IsLink ? ImageDirectory + "/LinkToFile_16x16.png" : string.Empty;
            }
        }
    }
}
