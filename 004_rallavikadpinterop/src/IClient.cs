/*
 * Looks up a client entity by ID, or lists clients taking a filter and a limit.
 */
using System.Collections.Generic;

namespace rallavik.adp.interop
{
    public interface IClient
    {
        EntityInstance GetClientByID(string ID);
        IEnumerable<EntityInstance> GetClients(string Filter, int Limit);
    }
}
