/*
 * Tree node with a folder name that only this class can set and a default view that anyone can
 * set.
 */
namespace RallaVik.DMF.WPFExtensions.Models
{
    internal class FavFolderVM : TreeItemVM
    {
        public FavFolderVM()
        {
        }

        public string FolderName { get; private set; }
        public string DefaultView { get; set; }
    }
}
