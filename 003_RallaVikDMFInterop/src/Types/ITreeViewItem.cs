/*
 * Read-only state of one node in the navigation tree: its identity, name and URLs, permissions,
 * display state and a link to its parent.
 */
using System;

namespace RallaVik.DMF.Interop.Types
{
    public interface ITreeViewItem
    {
        string Path { get; }
        bool CanNavigate { get; }
        string Description { get; }
        /// <summary>
        /// This is a 64-bit flags mask, so check a single right with HasFlag or a bitwise AND.
        /// </summary>
        SPBasePermissions EffectiveBasePermissions { get; }
        bool HasChildren { get; }
        bool HasNewContent { get; }
        Guid ID { get; }
        bool IsExpanded { get; }
        bool IsFiltered { get; }
        bool IsPushFavourite { get; }
        bool IsSelected { get; }
        DateTime LastAccessed { get; }
        bool LimitedAccess { get; }
        string Name { get; }
        string WebUrl { get; }
        TreeItemType Type { get; }
        TreeViewItem Parent { get; }
    }
}
