/*
 * Turns a tree view item into an ISPLocation. Both public overloads pass the item's Path or a
 * caller's path, plus its Name, to one private worker, which returns null for a null item, a blank
 * path or an item that is not a list, document set or folder, and otherwise builds the location
 * from the owning list and web.
 */
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.TreeView;

namespace RallaVik.DMF.WPFExtensions.CEF
{
    public static class CefUtility
    {
        /// <summary>
        /// A null item gives a null path here, so the worker returns null.
        /// </summary>
        public static ISPLocation GetLocationOfTreeItem(TreeItemVM treeItem)
        {
            return GetLocationOfTreeItem(treeItem, 
              treeItem?.Path, 
              treeItem?.Name);
        }
        /// <summary>
        /// Takes a path other than the item's own Path, but still uses the item's Name.
        /// </summary>
        public static ISPLocation GetLocationOfTreeItem(TreeItemVM treeItem, string path)
        {
          return GetLocationOfTreeItem(treeItem, 
            path,
            treeItem?.Name);
        }
        private static ISPLocation GetLocationOfTreeItem(TreeItemVM treeItem, 
          string path, 
          string name)
        {
            if (treeItem == null)
            {
                return null;
            }

            if (string.IsNullOrWhiteSpace(path))
            {
                return null;
            }
            
            // Only libraries, document sets and folders have a location.
            if (!(
                    (treeItem is ListVM)
                    || (treeItem is DocumentSetVM)
                    || (treeItem is FolderVM)
                ))
            {
                return null;
            }

            TreeUtils.TryFindParentVm(treeItem, out ListVM parentList);
            // If no parent list is found, a folder falls back to its own List.
            var artifactsList = 
              parentList?.List 
              ?? (treeItem as FolderVM)?.List;

            TreeUtils.TryFindParentWebOrSiteCollectionVm(treeItem, out TreeItemVM parentWebOrSiteCollectionVM);
            TreeUtils.TryGetWeb(parentWebOrSiteCollectionVM, out var artifactsWeb);

            // Without both the list and the web, the location is built from the path alone.
            if (artifactsList == null || artifactsWeb == null)
            {
                return SPLocation.FromPath(path, false);
            }

            return SPLocation.FromArtifacts(artifactsWeb, artifactsList, path, name, false);
        }
    }
}
