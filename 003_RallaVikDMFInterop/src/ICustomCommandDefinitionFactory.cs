using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Interop
{
    /// <summary>
    /// Is implemented by a DMF Custom Command Element.
    /// </summary>
    [ComVisible(false)]
    public interface ICustomCommandDefinitionFactory
    {
        /// <summary>
        /// Called to list the custom commands an element adds; each item in the sequence is one
        /// command definition.
        /// </summary>
        IEnumerable<CustomCommandDefinition>
          GetCommandDefinitions();
    }
}
