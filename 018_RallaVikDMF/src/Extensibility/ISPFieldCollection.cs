using System.Collections;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Only a count is exposed. Items are reached through the non-generic enumerator, so they need
    /// casting to ISPField.
    /// </summary>
    [ComVisible(true)]
    [Guid("0044210E-35AE-4EAA-8A56-F81BDF00A74C")]
    public interface ISPFieldCollection : IEnumerable
    {
        /// <summary>
        /// Returns the number of items in the collection.
        /// </summary>
        int Count { get; }
    }
}
