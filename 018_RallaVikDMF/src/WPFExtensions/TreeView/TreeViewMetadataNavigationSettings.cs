using System.Runtime.Serialization;

namespace RallaVik.DMF.WPFExtensions.TreeView
{
    /// <summary>
    /// The reply of LiteListHasMetadataNavigation; no caller reads a member of it yet.
    /// </summary>
    [DataContract]
    public class TreeViewMetadataNavigationSettings
    {
    }
}
