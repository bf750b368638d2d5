using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Object returned on attachment save event.
    /// Set cancel if we get cancel button when prompting user for folder location
    /// Filelocations might also be set via outlook explorer when creating offline files
    /// </summary>
    [Guid("2BB8D869-DB67-4D95-B3B2-855A744E19DF")]
    [ComVisible(true)]
    public interface ISaveAttachment
    {
        /// <summary>
        /// Set to true when the user cancels the folder prompt; callers should check it before
        /// reading the locations.
        /// </summary>
        bool Cancel { get; set; }
        /// <summary>
        /// Maps each file to the location it should be saved to.
        /// </summary>
        Dictionary<string, string> FileLocationsToSave { get; set; }
    }
}
