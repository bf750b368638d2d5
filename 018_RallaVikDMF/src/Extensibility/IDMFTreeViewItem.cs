using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Windows.Controls;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Client implemented interface for providing notification when tree view items are created.
    /// </summary>
    [ComVisible(true)]
    [Guid("71ACFB98-1DAF-4E46-8F62-90630FE7BBAE")]
    public interface IDMFTreeViewItem
    {
        /// <summary>
        /// Gets the base type of the item
        /// </summary>
        TreeItemTypes BaseItemType { get; }

        /// <summary>
        /// Gets if item can be navigated to from Recents
        /// </summary>
        bool CanNavigate { get; }

        /// <summary>
        /// Gets the description of the item.
        /// </summary>
        string Description { get; }

        /// <summary>
        /// Effective Permissions for the user.
        /// </summary>
        BasePermissions EffectiveBasePermissions { get; }

        /// <summary>
        /// Gets if the item has child items.
        /// </summary>
        bool HasChildren { get; }

        /// <summary>
        /// Gets if the item has new content.
        /// </summary>
        bool HasNewContent { get; }

        /// <summary>
        /// Gets the ID of the item.
        /// </summary>
        Guid ID { get; }

        /// <summary>
        /// Gets true if the tree item is expanded.
        /// </summary>
        bool IsExpanded { get; }

        /// <summary>
        /// Gets if item is filtered by name
        /// </summary>
        bool IsFiltered { get; }

        /// <summary>
        /// Gets If item is favourite of type Push
        /// </summary>
        bool IsPushFavourite { get; }

        /// <summary>
        /// Gets if item is selected in the tree
        /// </summary>
        bool IsSelected { get; }

        /// <summary>
        /// Gets the actual WPF TreeViewItem control.
        /// </summary>
        TreeViewItem Item { get; }

        /// <summary>
        /// Gets the last time the item was accessed.
        /// </summary>
        DateTime LastAccessed { get; }

        /// <summary>
        /// Gets if the user has limited access to the tree item
        /// </summary>
        bool LimitedAccess { get; }

        /// <summary>
        /// Gets the display name of the item.
        /// </summary>
        string Name { get; }

        /// <summary>
        /// Gets the server side path of the item.
        /// </summary>
        string Path { get; }

        /// <summary>
        /// Gets the parent of the item.
        /// </summary>
        IDMFTreeViewItem Parent { get; }

        /// <summary>
        /// Gets the public facing URL for the tree item.
        /// </summary>
        string WebUrl { get; }

        /// <summary>
        /// Gets the public facing URL for the tree item.
        /// </summary>
        string WebAppUrl { get; }

        /// <summary>
        /// Gets the server of the item.
        /// </summary>
        IServer Server { get; }

        /// <summary>
        /// Gets the child items.
        /// </summary>
        IEnumerable<IDMFTreeViewItem> Children { get; }

        /// <summary>
        /// Copies the IDMFTreeViewItem
        /// </summary>
        IDMFTreeViewItem Copy();
    }
}
