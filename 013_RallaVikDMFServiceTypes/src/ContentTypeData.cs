/*
 * Plain description of one content type: its name, id, column names, description and hidden flag.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.ServiceTypes
{
    public class ContentTypeData
    {
        public string Name { get; set; }
        public string Id { get; set; }
        public List<string> ColumnNames { get; set; }
        public string Description { get; set; }
        public bool Hidden { get; set; }
    }
}
