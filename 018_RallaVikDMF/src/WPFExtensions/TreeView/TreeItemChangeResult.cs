using System.Runtime.Serialization;

namespace RallaVik.DMF.WPFExtensions.TreeView
{
    /// <summary>
    /// What the service's change log says about the subfolders of a tree folder (FolderHasFolderChanges).
    /// </summary>
    [DataContract]
    public class TreeItemChangeResult
    {
        [DataMember]
        public bool HasChanges { get; set; }

        /// <summary>
        /// The list's change token after the changes read; the next check starts there.
        /// </summary>
        [DataMember]
        public string LastChangeToken { get; set; }
    }
}
