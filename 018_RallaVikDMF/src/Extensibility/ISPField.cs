using System.Runtime.InteropServices;
using System;
using System.Collections.Generic;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Represents a SharePoint field.
    /// </summary>
    [ComVisible(true)]
    [Guid("303DC8AF-51B9-4D4A-9C91-2E9B4BC5D715")]
    public interface ISPField
    {
        /// <summary>
        /// Gets the format
        /// </summary>
        string Format { get; }

        /// <summary>
        /// Gets the internal name.
        /// </summary>
        string InternalName { get; }

        /// <summary>
        /// Gets the LCID of the field.
        /// </summary>
        int LCID { get; }

        /// <summary>
        /// Gets the display name of the field.
        /// </summary>
        string Name { get; }

        /// <summary>
        /// Gets the type of the field.
        /// </summary>
        string Type { get; }

        /// <summary>
        /// Gets the full xml for the field.
        /// </summary>
        string Xml { get; }

        /// <summary>
        /// The customized (i.e. non core definition) properties of the content type in an XML property name/value notation.
        /// </summary>
        Dictionary<string, string> CustomizedProperties { get; }

        /// <summary>
        /// The localized field name.
        /// </summary>
        string DisplayName { get; }

        /// <summary>
        /// Retrieves a custom property for the content type using the underlying store's native XML definition.
        /// </summary>
        string GetProperty(string name);

        /// <summary>
        /// Gets or sets a value indicating whether or not the field is hidden.
        /// </summary>
        bool Hidden { get; set; }

        /// <summary>
        /// The unique identifier of the field within it's container.
        /// </summary>
        Guid Id { get; }

        /// <summary>
        /// A value that indicates whether the List or Content Type is read-only.
        /// </summary>
        bool ReadOnly { get; }

        /// <summary>
        /// A value that indicates whether the List or ContentType field is sealed and AllowDeletion is not set.
        /// </summary>
        bool Sealed { get; }

        /// <summary>
        /// Gets or sets a value indicating whether or not the field should be available to be set in an edit form.
        /// </summary>
        bool ShowInEditForm { get; set; }

        /// <summary>
        /// The unchanging name of the field within it's List.
        /// </summary>
        string StaticName { get; }

        /// <summary>
        /// Is field shared with content type
        /// </summary>
        bool IsShared { get; }
    }
}
