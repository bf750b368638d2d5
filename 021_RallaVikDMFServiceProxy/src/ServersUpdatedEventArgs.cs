/*
 * Holds a list of servers for an event handler; the list reference is stored as given.
 */
using System;
using System.Collections.Generic;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.ServiceProxy
{
    public class ServersUpdatedEventArgs : EventArgs
    {
        public List<Server> Servers { get; }

        public ServersUpdatedEventArgs(List<Server> servers)
        {
            this.Servers = servers;
        }
    }
}
