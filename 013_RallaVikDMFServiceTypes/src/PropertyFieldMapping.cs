/*
 * Wraps a list of FieldMapping entries in one settable property.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.ServiceTypes
{
    public class PropertyFieldMapping
    {
        public List<FieldMapping> FieldMapping { get; set; }
    }
}
