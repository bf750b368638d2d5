/*
 * Finds a matter entity by ID, or lists matters under the selected parent instances, taking a
 * filter and a limit.
 */
using System.Collections.Generic;

namespace rallavik.adp.interop
{
    public interface IMatter
    {
        EntityInstance GetMatterByID(string ID);
        IEnumerable<EntityInstance> GetMatters(List<EntityInstance> selectedParentEntityInstances, string Filter, int Limit);
    }
}
