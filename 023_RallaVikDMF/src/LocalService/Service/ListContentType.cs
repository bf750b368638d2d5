using DMFUtilities;
using DMF_Utility;
using RallaVik.DMF.LocalService.SharePoint;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.Listing;
using RallaVik.DMF.ServiceTypes.Listing.Hidden;
using RallaVik.DMF.ServiceTypes.Searching;
using RallaVik.DMF.ServiceTypes.Searching.KQL;
using RallaVik.DMF.ServiceTypes.Work.Search.Scopes;
using RallaVik.SharePoint.Official;
using RallaVik.SharePoint.WebServices.DMF;
using RallaVik.SharePoint.WebServices.DMF.Batching;
using RallaVik.SharePoint.WebServices.Security;
using MaS.Caching;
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
