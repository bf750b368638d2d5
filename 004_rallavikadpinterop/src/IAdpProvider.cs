/*
 * Lists the available entity types and, for one type, its instances narrowed by the selected
 * parent instances and a filter string.
 */
using System.Collections.Generic;

namespace rallavik.adp.interop
{
    public interface IAdpProvider
    {
        List<EntityType> GetEntityTypes();
        List<EntityInstance> GetEntityInstances(EntityType entityType, List<EntityInstance> selectedParentEntityInstances, string filter);
    }
}
