/*
 * Wraps a list of SaveOnSendConfiguration entries in one settable property.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.ServiceTypes
{
    public class SaveOnSendMessageClassConfiguration
    {
        public List<SaveOnSendConfiguration> SaveOnSendConfiguration { get; set; }
    }
}
