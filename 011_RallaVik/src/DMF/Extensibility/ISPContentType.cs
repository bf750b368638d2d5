using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Embedded COM interop type. The Guid must stay identical across assemblies for type
    /// equivalence to hold.
    /// </summary>
    [ComImport, Guid("35421C54-CCF0-49B4-8A8A-F3FB3CB41BF9"), TypeIdentifier]
    public interface ISPContentType
    {
        /// <summary>
        /// The description of the content type.
        /// </summary>
        string Description { get; }

        /// <summary>
        /// The fields available in the content type including inherited fields.
        /// </summary>
        IEnumerable<ISPField> Fields { get; }

        /// <summary>
        /// The unique (within the scope of the content type) identifier of the content type.
        /// </summary>
        string Id { get; }

        /// <summary>
        /// The List containing the content type.
        /// </summary>
        ISPList List { get; }

        /// <summary>
        /// The name of the content type.
        /// </summary>
        string Name { get; }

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
