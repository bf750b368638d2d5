using System.Windows;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.WPFExtensions.TreeView
{
    /// <summary>
    /// Walks up the tree: the visual tree of tree view items, or the chain of tree item view models.
    /// </summary>
    public static class TreeUtils
    {
        /// <summary>The nearest visual ancestor of type T, or null.</summary>
        public static T TryFindParent<T>(DependencyObject child) where T : DependencyObject =>
            VisualHelper.TryGetParent(child, out T parent) ? parent : null;

        /// <summary>The item itself or its nearest ancestor of type T.</summary>
        public static bool TryFindParentVm<T>(TreeItemVM item, out T parent) where T : TreeItemVM
        {
            for (var current = item; current != null; current = current.Parent)
            {
                if (current is T match)
                {
                    parent = match;
                    return true;
                }
            }

            parent = null;
            return false;
        }

        /// <summary>The item itself or its nearest ancestor that is a web or a site collection.</summary>
        public static bool TryFindParentWebOrSiteCollectionVm(TreeItemVM item, out TreeItemVM parent)
        {
            for (parent = item; parent != null; parent = parent.Parent)
            {
                if (parent is WebVM || parent is SiteVM) return true;
            }

            return false;
        }

        /// <summary>The web of a web view model, or the root web of a site collection view model.</summary>
        public static bool TryGetWeb(TreeItemVM item, out miveRenWeb web)
        {
            web = (item as WebVM)?.Web ?? (item as SiteVM)?.Site?.RootWeb;
            return web != null;
        }

        /// <summary>The web that holds the item (see TryFindParentWebOrSiteCollectionVm and TryGetWeb).</summary>
        public static bool TryFindParentWeb(TreeItemVM item, out miveRenWeb web)
        {
            web = null;
            return TryFindParentWebOrSiteCollectionVm(item, out var parent) && TryGetWeb(parent, out web);
        }
    }
}
