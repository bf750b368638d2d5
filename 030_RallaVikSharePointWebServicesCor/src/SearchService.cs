/*
 * Exposes the search web service's QueryEx, Query and GetQuerySuggestions calls as typed methods.
 * Each passes the caller's query XML straight to the QueryService proxy through the base class's
 * invokeWebMethod and casts the returned object to the expected type.
 */
using System.Data;
using RallaVik.SharePoint.WebServices.Core.Search;

namespace RallaVik.SharePoint.WebServices.Core
{
    public abstract class SearchService : mvSPwebService<QueryService>
    {
        public SearchService(string serverPath)
            : base(serverPath)
        {
            // Both constructors set the same relative path to the search endpoint, so either
            // construction route targets search.asmx.
            this.serviceRelPath = $"/_vti_bin/search.asmx";
        }

        public SearchService(string serverPath, bool isWebpath)
            : base(serverPath, isWebpath)
        {
            this.serviceRelPath = $"/_vti_bin/search.asmx";
        }

        private QueryService searchService => service;

        public DataSet QueryEx(string queryXml)
        {
            return (DataSet)invokeWebMethod(() => searchService.QueryEx(queryXml));
        }

        public string Query(string queryXml)
        {
            return (string)invokeWebMethod(() => searchService.Query(queryXml));
        }

        public string[] GetQuerySuggestions(string queryXml)
        {
            return (string[])invokeWebMethod(() => searchService.GetQuerySuggestions(queryXml));
        }
    }
}
