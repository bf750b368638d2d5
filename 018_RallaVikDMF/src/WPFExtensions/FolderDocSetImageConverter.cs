/*
 * Picks the 32-pixel image URI for a folder view model. The document-set image is used only when
 * Folder.IsDocumentSet is true. The new-folder image covers every other case: a null value, a null
 * Folder, a false flag, or a value that is not a FolderViewModel.
 */
using RallaVik.DMF.WPFExtensions.Windows.Dialogs.ViewModel;
using System;
using System.Globalization;

namespace RallaVik.DMF.WPFExtensions
{
    public class FolderDocSetImageConverter : OneWayConverter
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var isDocumentSet = (value as FolderViewModel)?.Folder?.IsDocumentSet;

            if (isDocumentSet != true)
            {
                return "pack://application:,,,/RallaVik.DMF.WPFExtensions;component/Resources/Images/NewFolder_32x32.png";
            }

            return "pack://application:,,,/RallaVik.DMF.WPFExtensions;component/Resources/Images/DocumentSet_32x32.png";
        }
    }
}
