/*
 * Runs a keyword search against a site and turns the rows of the first result table into
 * SearchResult objects. SearchAsync builds the query, optionally adds a refinement filter, runs it
 * in one client round trip and passes the rows to ProcessSearchResults. For each row,
 * ProcessSearchResults decodes the path, classifies the row with FindSearchResultType and drops
 * lists whose titles match NodesToHide. It then stores the row's URL relative to the search
 * location. Any exception is traced and becomes an empty list, so callers see a failure the same
 * way as a search with no hits.
 */
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.SharePoint.WebServices.Core;
using Microsoft.SharePoint.Client.Search.Query;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
namespace RallaVik.DMF.LocalService.Search
{
    internal static class TreeSearch
    {
        /// <summary>
        /// This is matched as a prefix in FindSearchResultType, so any content type ID that begins
        /// with this value counts as a document set folder.
        /// </summary>
        private const string DocumentFolderContentTypeId = "0x0120D520";

        public static async Task<List<SearchResult>> SearchAsync(string webUrl, string queryText, string serverRelativeSearchUrl, int rowLimit, string refinementFilters)
        {
            try
            {
                using (var context = new miveRenClientContext(webUrl, false))
                {
                    // https://docs.microsoft.com/en-us/sharepoint/dev/general-development/how-to-query-for-information-using-keyword-query-language-kql-and-search-apis
                    var query = new KeywordQuery(context)
                    {
                        QueryText = queryText,
                        SelectProperties = { "Title", "Path", "ContentClass", "ContentTypeId", "WebTemplate" },
                        StartRow = 0,
                        RowLimit = rowLimit,
                        TrimDuplicates = false,
                        EnableStemming = true,
                        EnableQueryRules = false
                    };

                    // This query property is set before execution so that it is sent together with
                    // the query.
                    query.Properties.SetQueryPropertyValue("clienttype", new QueryPropertyValue { StrVal = "AllResultsQuery", QueryPropertyValueTypeIndex = 1 });

                    // A null or empty filter adds nothing, and at most one filter string is ever
                    // added.
                    if (!string.IsNullOrEmpty(refinementFilters))
                    {
                        query.RefinementFilters.Add(refinementFilters);
                    }

                    var executor = new SearchExecutor(context);

                    // ExecuteQuery only queues the request, so results.Value is not filled until
                    // ExecuteQueryAsync on the next line completes.
                    var results = executor.ExecuteQuery(query);
                    await context.ExecuteQueryAsync();

                    var nodesToHide = Utilities.WebServiceProcessing.NodesToHide;

                    // ProcessSearchResults runs inside the try, so errors while reading rows are
                    // also caught below.
                    return ProcessSearchResults(serverRelativeSearchUrl, results, nodesToHide);
                }
            }
            catch (Exception ex)
            {
                // The exception is swallowed here, and the caller gets an empty list in place of
                // an error.
                DMFUtilities.Trace.WriteError($"Exception occurred during search. webUrl: '{webUrl}'. queryText: '{queryText}'. serverRelativeSearchUrl: '{serverRelativeSearchUrl}'. rowLimit: '{rowLimit}': {ex}");
                return new List<SearchResult>();
            }
        }

        private static List<SearchResult> ProcessSearchResults(string serverRelativeSearchUrl, Microsoft.SharePoint.Client.ClientResult<ResultTableCollection> results, IList<string> nodesToHide)
        {
            var searchResults = new List<SearchResult>();

            // Only the first table is read. If the collection is empty, the index throws and the
            // whole search returns an empty list.
            foreach (var resultRow in results.Value[0].ResultRows)
            {
                // The doubly encoded %2523 is collapsed to %23 before Decode runs, so "a%2523b"
                // reaches Decode as "a%23b".
                var path = DMFUtilities.UrlUtility.Decode(resultRow["Path"].ToString().Replace("%2523", "%23"));
                // ContentClass and Title are called with ToString directly, so a null value in
                // either throws and ends the whole search with no results.
                var contentClass = resultRow["ContentClass"].ToString();
                var title = resultRow["Title"].ToString();
                var contentTypeId = GetContentTypeId(resultRow);
                var webTemplate = GetWebTemplate(resultRow);

                var resultType = FindSearchResultType(path, contentClass, contentTypeId, webTemplate);

                // Skip lists whose title ends with one of the nodes to hide.
                if (resultType == SearchResultType.List && nodesToHide.Any(x => title.EndsWith(x, StringComparison.OrdinalIgnoreCase)))
                {
                    // The match is a case-insensitive suffix, so a hidden node "Drafts" also skips
                    // a list titled "Team drafts".
                    continue;
                }

                var url = Utilities.ServiceUtils.GetUrl(path);

                var serverRelativeUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(url);
                var searchLocationRelativeUrl = GetSearchLocationRelativeUrl(serverRelativeSearchUrl, serverRelativeUrl);

                var searchResult = new SearchResult
                {
                    Path = url,
                    Title = title,
                    SearchLocationRelativeUrl = string.IsNullOrEmpty(searchLocationRelativeUrl) ? "/" : searchLocationRelativeUrl,
                    ResultType = resultType
                };

                searchResults.Add(searchResult);
            }

            return searchResults;
        }

        /// <summary>
        /// For example, a search URL of "/sites/a" and a result at "/sites/a/docs" give "/docs". A
        /// null or empty search URL returns the full server-relative URL.
        /// </summary>
        private static string GetSearchLocationRelativeUrl(string serverRelativeSearchUrl, string serverRelativeUrl)
        {
            if (string.IsNullOrEmpty(serverRelativeSearchUrl))
                return serverRelativeUrl;

            return serverRelativeUrl.Replace(serverRelativeSearchUrl, string.Empty);
        }

        /// <summary>
        /// A null value becomes empty, so in FindSearchResultType such list items fail the prefix
        /// test and are classified as Email.
        /// </summary>
        private static string GetContentTypeId(IDictionary<string, object> resultRow)
        {
            if (resultRow["ContentTypeId"] == null)
                return string.Empty;

            return resultRow["ContentTypeId"].ToString();
        }

        /// <summary>
        /// A missing key and a null value both yield an empty string, which makes site rows fall
        /// through to Site.
        /// </summary>
        private static string GetWebTemplate(IDictionary<string, object> resultRow)
        {
            var webTemplate = string.Empty;
            if (resultRow.TryGetValue("WebTemplate", out var webTemplateObject))
            {
                webTemplate = webTemplateObject != null ? webTemplateObject.ToString() : string.Empty;
            }
            return webTemplate;
        }

        /// <summary>
        /// Order matters: the WebFldr.aspx path wins over any content class, and STS_ListItem is
        /// tested before STS_List because it also starts with "STS_List". Anything unmatched is
        /// treated as File.
        /// </summary>
        private static SearchResultType FindSearchResultType(string path, string contentClass, string contentTypeId, string webTemplate)
        {
            if (path.EndsWith("WebFldr.aspx", StringComparison.OrdinalIgnoreCase))
            {
                return SearchResultType.File;
            }
            if (contentClass.Equals("STS_Web", StringComparison.OrdinalIgnoreCase))
            {
                return SearchResultType.Folder;
            }
            if (contentClass.StartsWith("STS_ListItem", StringComparison.OrdinalIgnoreCase))
            {
                if (contentTypeId.StartsWith(DocumentFolderContentTypeId, StringComparison.OrdinalIgnoreCase))
                {
                    return SearchResultType.DocumentSetFolder;
                }
                return SearchResultType.Email;
            }
            if (contentClass.StartsWith("STS_List", StringComparison.OrdinalIgnoreCase))
            {
                return SearchResultType.List;
            }
            if (contentClass.StartsWith("STS_Site", StringComparison.OrdinalIgnoreCase))
            {
                // This switch compares case-sensitively, unlike the other case-insensitive tests
                // in this method.
                switch (webTemplate)
                {
                    case "GROUP":
                    case "TEAMCHANNEL":
                        return SearchResultType.Channel;
                    case "SPSPERS":
                        return SearchResultType.MySiteFolder;
                    default:
                        return SearchResultType.Site;
                }
            }
            return SearchResultType.File;
        }
    }
}
