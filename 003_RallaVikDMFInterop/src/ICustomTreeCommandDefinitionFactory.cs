using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Interop
{
    /// <summary>
    /// Is implemented by a NavigationMenu Command Element.
    /// </summary>
    [ComVisible(false)]
    public interface ICustomTreeCommandDefinitionFactory
    {
        /// <summary>
        /// Like GetCommandDefinitions, but for commands shown in the navigation tree.
        /// </summary>
        IEnumerable<CustomTreeCommandDefinition>
          GetTreeCommandDefinitions();
    }
}
