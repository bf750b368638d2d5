/*
 * Decides whether an Outlook folder is, or sits beneath, a folder named after the platform label
 * in angle brackets, walking parents recursively.
 */
using System.Windows;

namespace RallaVik.DMF.OutlookShared
{
    using Outlook = Microsoft.Office.Interop.Outlook;
    public static class FolderHelper
    {
        public static bool IsFavoriteFolder(Outlook.MAPIFolder folder)
        {
            if (folder == null)
            {
                return false;
            }

            // With label "X" the match is "<X>"; a missing resource gives "<>".
            if (folder.Name == "<" + Application.Current.Resources["_DMF_PlatformLabel"]?.ToString() + ">")
            {
                return true;
            }

            if (folder.Parent == null)
            {
                return false;
            }

            // A parent that is not a MAPIFolder casts to null and ends the walk as false.
            return IsFavoriteFolder(folder.Parent as Outlook.MAPIFolder);
        }
    }
}
