/*
 * Holds a content type's name, schema XML and new-form URL as a small mutable record that is
 * filled by its constructor and stays writable afterwards.
 */
using DMFUtilities;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.SharePoint.WebServices.DMF;
using Microsoft.SharePoint.Client.Taxonomy;

namespace RallaVik.DMF.LocalService.Service
{
    internal class ListContentType
    {
        public string Name { get; set; }
        public string SchemaXml { get; set; }
        public string NewFormUrl { get; set; }

        public ListContentType(string name, string schema, string url)
        {
            Name = name;
            SchemaXml = schema;
            NewFormUrl = url;
        }
    }
}
