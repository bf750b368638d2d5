/*
 * Finds a library entity by matter web url and ID, or lists libraries under the selected parent
 * instances, taking a filter and a limit.
 */
using System.Collections.Generic;

namespace rallavik.adp.interop
{
    public interface ILibrary
    {
        EntityInstance GetLibraryByID(string MatterWebUrl, string ID);
        IEnumerable<EntityInstance> GetLibraries(List<EntityInstance> selectedParentEntityInstances, string Filter, int Limit);
    }
}
