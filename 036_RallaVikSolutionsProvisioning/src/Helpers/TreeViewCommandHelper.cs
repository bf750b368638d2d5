/*
 * Helpers for the tree-view commands: loading icon images from this assembly's resources, enabling
 * TLS 1.2, and checking what is selected in the tree. A command first calls ValidateCanExecuteArgs
 * to get the tree view from the event. It then calls either TryGetWebAppItem, which walks up from
 * the selection to the nearest web application node, or GetHubSiteUrl, which reads the selected
 * item's path. Lookup failures are logged and reported as false, with null in the out value,
 * instead of being thrown.
 */
using System;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Interop;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;

namespace RallaVik.Solutions.Provisioning.Helpers
{
    internal static class TreeViewCommandHelper
    {
        private const string CurrentAssemblyName = "RallaVik.Solutions.Provisioning";
        
        internal static Image GetIcon(string iconComponentPath)
        {
            var image = new BitmapImage();
            image.BeginInit();
            // The pack URI resolves iconComponentPath as a resource compiled into the assembly
            // named by CurrentAssemblyName.
            image.UriSource = new Uri($"pack://application:,,,/{CurrentAssemblyName};component/{iconComponentPath}", UriKind.Absolute);
            image.EndInit();

            return new Image {Source = image};
        }

        /// <summary>
        /// SharePoint Online needs TLS 1.2, which older framework defaults leave out.
        /// </summary>
        internal static void SetSecurityProtocol()
        {
            // The bitwise OR adds TLS 1.2 and keeps every protocol that is already enabled.
            System.Net.ServicePointManager.SecurityProtocol |= System.Net.SecurityProtocolType.Tls12;
        }

        internal static bool ValidateCanExecuteArgs(RoutedEventArgs args, out IDMFTreeView treeView)
        {
            // Rejects a source that is not a tree view, an empty selection, and an item of type
            // None. It also rejects a non-hub-site item without a Path, so a hub site item passes
            // even when its Path is null.
            if (!(args.Source is IDMFTreeView eventTreeView) || eventTreeView.SelectedItem == null ||
                (eventTreeView.SelectedItem.BaseItemType != TreeItemTypes.HubSite && eventTreeView.SelectedItem.Path == null) ||
                eventTreeView.SelectedItem.BaseItemType == TreeItemTypes.None)
            {
                treeView = null;
                return false;
            }

            treeView = eventTreeView;
            return true;
        }
        internal static bool TryGetWebAppItem(IDMFTreeView treeView, out IDMFTreeViewItem webAppItem)
        {
            // Searches from the selection upward for a WebApplication node and stops with failure
            // once it reaches a Servers node.
            if (!TreeViewCommandHelper.TryGetParentOrSelfByType(treeView.SelectedItem, TreeItemTypes.WebApplication, TreeItemTypes.Servers, out webAppItem))
            {
                Logging.LogError($"{nameof(TreeViewCommandHelper)}.{nameof(TryGetWebAppItem)} failed to get web app item.");
                return false;
            }

            if (string.IsNullOrWhiteSpace(webAppItem.Path))
            {
                Logging.LogError($"{nameof(TreeViewCommandHelper)}.{nameof(TryGetWebAppItem)} webApplication URL is null, empty or whitespace.");
                webAppItem = null;
                return false;
            }

            return true;
        }

        internal static string GetHubSiteUrl(IDMFTreeView treeView)
        {
            return treeView.SelectedItem.Path;
        }

        private static bool TryGetParentOrSelfByType(IDMFTreeViewItem item, TreeItemTypes types, TreeItemTypes parentTypesToBreak,
            out IDMFTreeViewItem parentItem)
        {
            try
            {
                if (item == null)
                {
                    parentItem = null;
                    return false;
                }

                // A flags test: it matches when every bit of the item's type is also in types. The
                // match is checked before the stop types, so an item of both kinds counts as
                // found. Example: if the selected item is neither type but its parent is a
                // WebApplication, the recursive call returns that parent.
                if ((item.BaseItemType & types) == item.BaseItemType)
                {
                    parentItem = item;
                    return true;
                }

                if ((item.BaseItemType & parentTypesToBreak) == item.BaseItemType)
                {
                    parentItem = null;
                    return false;
                }

                // Recurses until a match, a stop type or a null Parent ends the walk.
                return TryGetParentOrSelfByType(item.Parent, types, parentTypesToBreak, out parentItem);
            }
            catch (Exception e)
            {
                // Any exception during the walk, such as one raised while reading Parent, is
                // logged and reported as not found.
                Logging.LogError($"{nameof(TreeViewCommandHelper)}.{nameof(TryGetParentOrSelfByType)} - {e}");
                parentItem = null;
                return false;
            }
        }
    }
}
