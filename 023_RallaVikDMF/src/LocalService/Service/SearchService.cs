/*
 * WCF singleton that forwards search requests to a search client created per call for the given
 * servicepath, and returns the results unchanged. Calls may run concurrently; the service holds no
 * state beyond its shared instance, and client errors reach the caller with details included in
 * faults.
 */
using System.Data;
using System.ServiceModel;
using RallaVik.DMF.ServiceTypes.ServiceContracts;

namespace RallaVik.DMF.LocalService.Service
{
    [ServiceBehavior(InstanceContextMode=InstanceContextMode.Single, IncludeExceptionDetailInFaults=true, UseSynchronizationContext=false, ConcurrencyMode=ConcurrencyMode.Multiple, Namespace="http://rallavik.com.au/localservices")]
    public class SearchService : ISearchService
    {
        public static SearchService Current { get; }

        static SearchService()
        {
            Current = new SearchService();
        }

        private SearchService()
        {
        }
        /// <summary>
        /// Performs no work and never throws.
        /// </summary>
        public void CheckReady()
        {
        }
        #region ISearchService Members
        /// <summary>
        /// Each method holds the DMF client through its Core base type, so only members of that
        /// base type are called.
        /// </summary>
        public string[] GetQuerySuggestions(string servicepath, string queryXml)
        {
            RallaVik.SharePoint.WebServices.Core.SearchService searchService = new RallaVik.SharePoint.WebServices.DMF.SearchService(servicepath);
            return searchService.GetQuerySuggestions(queryXml);
        }

        public string Query(string servicepath, string queryXml)
        {
            RallaVik.SharePoint.WebServices.Core.SearchService searchService = new RallaVik.SharePoint.WebServices.DMF.SearchService(servicepath);
            return searchService.Query(queryXml);
        }

        public DataSet QueryEx(string servicepath, string queryXml)
        {
            RallaVik.SharePoint.WebServices.Core.SearchService searchService = new RallaVik.SharePoint.WebServices.DMF.SearchService(servicepath);
            return searchService.QueryEx(queryXml);
        }
        #endregion
    }
}
