using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Represents a location in SharePoint.
    /// </summary>
    [ComVisible(true)]
    [Guid("03613594-14B8-44F9-9D93-087CB7B2BB2F")]
    public interface ISPLocation
    {
        /// <summary>
        /// Gets the file name.
        /// </summary>
        string FileName { get; }

        /// <summary>
        /// Gets the folder path.
        /// </summary>
        string FilePath { get; }

        /// <summary>
        /// Gets the list path if applicable.
        /// </summary>
        string ListPath { get; }

        /// <summary>
        /// Gets the list ID if applicable.
        /// </summary>
        Guid ListId { get; }

        /// <summary>
        /// Gets the list title if applicable.
        /// </summary>
        string ListTitle { get; }

        /// <summary>
        /// Gets the sever.
        /// </summary>
        IServer Server { get; }

        /// <summary>
        /// Gets the web URL.
        /// </summary>
        string WebUrl { get; }

        /// <summary>
        /// Gets the web title.
        /// </summary>
        string WebTitle { get; }

        /// <summary>
        /// Gets the web ID.
        /// </summary>
        Guid WebId { get; }

        /// <summary>
        /// Gets the server side path of the item.
        /// </summary>
        string Path { get; }

        /// <summary>
        /// Gets the name of the item.
        /// </summary>
        string Name { get; }

        /// <summary>
        /// Gets if item is a file.
        /// </summary>
        bool IsFile { get; }

        /// <summary>
        /// Gets if item is a folder.
        /// </summary>
        bool IsFolder { get; }
    }
}
