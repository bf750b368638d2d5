using System.Runtime.InteropServices;
using System.Collections.Generic;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Represents a SharePoint content type.
    /// </summary>
    [ComVisible(true)]
    [Guid("35421C54-CCF0-49B4-8A8A-F3FB3CB41BF9")]
    public interface ISPContentType
    {
        /// <summary>
        /// Gets the ID of the content type.
        /// </summary>
        string Id { get; }

        /// <summary>
        /// Gets the name of the content type
        /// </summary>
        string Name { get; }

        /// <summary>
        /// The description of the content type.
        /// </summary>
        string Description { get; }

        /// <summary>
        /// The fields available in the content type including inherited fields.
        /// </summary>
        IEnumerable<ISPField> Fields { get; }

        /// <summary>
        /// The List containing the content type.
        /// </summary>
        ISPList List { get; }

        /// <summary>
        /// The (Major.Minor) version of the content type.
        /// </summary>
        string Version { get; }

        /// <summary>
        /// The xml string representing the content type.
        /// </summary>
        string XML { get; }
    }
}
