using RallaVik.DMF.Extensibility;

namespace RallaVik.DMF.WPFExtensions.TreeView
{
    /// <summary>
    /// Which plug-in tree commands a node's context menu offers: the tree's current mode must be
    /// one the command is available in, and the node's type one the command supports. Nodes
    /// without a type (groups, roots, placeholders) and a tree without a mode offer none.
    /// </summary>
    public static class ExternalTreeCommandRule
    {
        public static bool IsShownFor(TreeModes availableInModes, TreeItemTypes supportedItemTypes, TreeMode currentMode, TreeItemTypes itemType)
        {
            return currentMode != TreeMode.None
                   && itemType != TreeItemTypes.None
                   && availableInModes.HasFlag((TreeModes)currentMode)
                   && supportedItemTypes.HasFlag(itemType);
        }
    }
}
