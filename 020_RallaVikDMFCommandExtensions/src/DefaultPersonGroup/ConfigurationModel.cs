/*
 * Carries a configurable list of field names; nothing here fills or checks it.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.CommandExtensions.DefaultPersonGroup{
    public class ConfigurationModel
    {
        public List<string> FieldNames { get; set; }
    }
}
