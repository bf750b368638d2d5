using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Represents a collection of list items in the document set.
    /// </summary>
    [ComVisible(true)]
    [Guid("41D8EA3D-0C5C-4416-9B48-DD9C9D380E32")]
    public interface IDMFFileListItemCollection
    {
        /// <summary>
        /// Gets the XML schema of the list.
        /// </summary>
        string ListSchema { get; }

        /// <summary>
        /// Gets the date only format source to consume.
        /// </summary>
        string DateOnlyFormat { get; }

        /// <summary>
        /// Gets the dateTime format source to consume.
        /// </summary>
        string DateTimeFormat { get; }

        /// <summary>
        /// Gets the date and time culture id to use when translating to local culture settings. 
        /// </summary>
        string CultureID { get; }

        /// <summary>
        /// Gets the list object.
        /// </summary>
        ISPList List { get; }

        /// <summary>
        /// Gets the view name of the displayed document set.
        /// </summary>
        string ViewName { get; }
    }
}
