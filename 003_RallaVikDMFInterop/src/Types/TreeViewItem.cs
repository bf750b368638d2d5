using System;
using System.Runtime.InteropServices;
using RallaVik.DMF.WPFExtensions.Models;

namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    /// COM-facing wrapper over a node of the tree (RallaVik.DMF.WPFExtensions.Models.TreeItemVM).
    /// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(ITreeViewItem))]
    public class TreeViewItem : ProxyObject, ITreeViewItem
    {
        public TreeViewItem() : base(null)
        { }

        internal TreeItemVM Object => Unwrap<TreeItemVM>();

        /// <summary>
        /// The node and the tree a command was raised on.
        /// </summary>
        internal TreeItemVM SourceModel { get; set; }
        internal WPFExtensions.TreeView.TreeView SourceTree { get; set; }

        #region ITreeViewItem Members

        public string Path => Object.Path;
        public bool CanNavigate => Object.CanNavigate;
        public string Description => Object.Description;
        public SPBasePermissions EffectiveBasePermissions => (SPBasePermissions)(ulong)Object.EffectiveBasePermissions;
        public bool HasChildren => Object.HasChildren;
        public bool HasNewContent => Object.HasNewContent;
        public Guid ID => Object.ID;
        public bool IsExpanded => Object.IsExpanded;
        public bool IsFiltered => Object.IsFiltered;
        public bool IsPushFavourite => Object.IsPushFavourite;
        public bool IsSelected => Object.IsSelected;
        public DateTime LastAccessed => Object.LastAccessed;
        public bool LimitedAccess => Object.LimitedAccess;
        public string Name => Object.Name;
        public string WebUrl => Object.WebUrl;
        public TreeItemType Type => (TreeItemType)Object.BaseItemType & TreeItemType.All;
        public TreeViewItem Parent => WrapObject<TreeViewItem>(Object.Parent);

        #endregion
    }
}
