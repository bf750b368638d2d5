/*
 * Builds SharePoint search REST query URLs that list sites under a server, and defines a small
 * regional-settings holder. SearchRequestUrl looks up the server configuration for its URL's
 * authority when it is constructed. Callers then set its public properties and call ToString.
 * ToString rebuilds the whole request from the current values each time: query text, path scope,
 * group-site handling, an optional custom result source, filter, refiners and paging.
 */
using System;
using System.Globalization;
using System.Web;
using DMFUtilities;
using RallaVik.SharePoint.WebServices.DMF;
using RallaVik.DMF.LocalService.Service;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.LocalService.Service
{
    /// <summary>
    /// Plain holder for a locale id, a 24-hour time flag and a time zone name.
    /// </summary>
    public class RegionalSettingsInfo
    {
        public int LocaleId { get; set; }
        public bool Time24 { get; set; }
        public string TimeZoneName { get; set; }
        /// <summary>
        /// Used to indicate to derived classes (and XMLFileCreator implementations)
        /// whether or not we should follow the web regional settings.
        /// </summary>
        public bool FollowWeb { get; set; } = true;
    }

    public class SearchRequestUrl
    {
        /// <summary>
        /// Starting value of RowLimit. The property does not clamp larger values set later.
        /// </summary>
        internal const int MaxRowLimit = 500;
        /// <summary>
        /// Sent as sourceid unless a custom result source applies. A configured source equal to
        /// this value counts as no custom source.
        /// </summary>
        public static string LocalResultsSourceId { get { return "8413cd39-2156-4e00-b54d-11efd9abdb89"; } }

        private readonly Server _server;
        private readonly string _serverUrl;
        private string _filter;
        public bool AllowCustomResultSources { get; set; }

        public bool IncludeTeamSites { get; set; }
        /// <summary>
        /// Group and team sites are included only for servers that Is365 accepts, and then only
        /// when the server enables private groups or IncludeTeamSites is set.
        /// </summary>
        private bool EnableGroupSites { get { return (_server.EnablePrivateGroups || IncludeTeamSites) && DMFUtilities.ServerUtils.Is365(_serverUrl); } }

        private string CustomResultSourceRelativeSitePath => _server?.CustomResultSourceRelativeSitePath ?? string.Empty;

        private bool UseSiteDefinedResultSource
        {
            // Needs both the opt-in flag and a non-blank site path. When this is true, ToString
            // sends the request to that site instead of Url.
            get { return AllowCustomResultSources && !string.IsNullOrWhiteSpace(CustomResultSourceRelativeSitePath); }
        }

        private string CustomResultSourceId => _server?.BrowseResultSource ?? string.Empty;

        private bool UseCustomResultSource
        {
            // Needs the opt-in flag and a non-blank source id that differs from the local results
            // source.
            get { return AllowCustomResultSources && !string.IsNullOrWhiteSpace(CustomResultSourceId) && !LocalResultsSourceId.Equals(CustomResultSourceId); }
        }

        public string FilterProperty { get; set; } = "Title";
        public string Filter { get; set; } = string.Empty;

        /// <summary>
        /// A raw filter set through this property takes priority. Otherwise the filter is built as
        /// property:value, so FilterProperty Title with Filter Finance gives Title:Finance. The
        /// result is empty when neither is set.
        /// </summary>
        public string FilterQuery
        {
            get
            {
                if (!string.IsNullOrEmpty(_filter))
                {
                    return _filter;
                }
                if (!string.IsNullOrEmpty(Filter))
                {
                    return FilterProperty + ":" + Filter;
                }
                return string.Empty;
            }
            set { _filter = value; }
        }

        public string Path { get; set; } = string.Empty;
        public string QueryText { get; set; } = "contentclass:\"STS_Site\"";

        public int RowLimit { get; set; } = MaxRowLimit;

        public string SortList { get; set; } = string.Empty;

        public string SelectProperties { get; set; } = "DepartmentId,Description,Path,SiteId,Title,WebId,WebTemplate,contentclass";

        public SearchRequestUrl(string url)
        {
            Url = url.TrimEnd(new[] { '/' });

            _serverUrl = new Uri(Url).GetLeftPart(UriPartial.Authority);
            _server = ServerCollection.Current[_serverUrl];
        }

        public int StartRow { get; set; }
        public bool TrimDuplicates { get; set; }

        public string Url { get; }


        public override string ToString()
        {
            var enableDynamicGroups = string.Empty;

            string sourceId = LocalResultsSourceId;
            string queryText = QueryText;

            var path = Path;

            if (EnableGroupSites)
            {
                enableDynamicGroups = "EnableDynamicGroups:true";
            }
            else
            {
                // Without group sites, results with the group and team-channel web templates are
                // excluded.
                queryText = QueryText + " WebTemplate<>GROUP AND WebTemplate<>TEAMCHANNEL";
            }
            // An empty Path scopes the search to the whole server authority.
            path = string.IsNullOrEmpty(path) ? _serverUrl : path;
            queryText += " Path:\"" + path + "\"";
            if (UseCustomResultSource)
            {
                sourceId = CustomResultSourceId;
                // A custom result source supplies its own query, so all text built so far,
                // including the Path scope, is dropped. Only the filter added below remains.
                queryText = string.Empty;
            }
            if (!string.IsNullOrEmpty(FilterQuery))
            {
                queryText += " " + FilterQuery;
                // Removes the leading space left when queryText was emptied for a custom source.
                queryText = queryText.TrimStart(new[] { ' ' });
            }

            // Single quotes are doubled because each value is wrapped in single quotes, so O'Neil
            // is sent as 'O''Neil'.
            var refinersstring = string.IsNullOrWhiteSpace(Refiners) ? string.Empty : "&refiners='" + Refiners.Replace("'", "''") + "'";
            var refinementfilterstring = string.IsNullOrWhiteSpace(RefinementFilters) ? string.Empty : "&refinementfilters='" + RefinementFilters.Replace("'", "''") + "'";
            var collapsespecificationstring = string.IsNullOrWhiteSpace(CollapseSpecification) ? string.Empty : "&collapsespecification='" + CollapseSpecification.Replace("'", "''") + "'";
            var sortliststring = string.IsNullOrEmpty(SortList) ? string.Empty : "&sortlist='" + SortList + "'";

            var u = UseSiteDefinedResultSource
                ? _serverUrl + "/" + CustomResultSourceRelativeSitePath.Trim(new[] { '/' })
                : Url;
            // startRow is left out for 0, which is the first page.
            var startrow = StartRow > 0 ? "&startRow=" + StartRow.ToString(CultureInfo.InvariantCulture) : string.Empty;

            // The Properties parameter carries EnableDynamicGroups:true only when group sites are
            // enabled, and is otherwise an empty quoted string. trimduplicates is lowercased to
            // true or false.
            var retString = u + "/_api/search/query?"
                          + "querytext='" + queryText.Replace("'", "''") + "'"
                          + "&selectproperties='" + SelectProperties + "'"
                          + "&trimduplicates=" + TrimDuplicates.ToString().ToLower()
                          + string.Format("&rowlimit={0}", RowLimit)
                          + "&enablequeryrules=false"
                          + "&clienttype='AllResultsQuery'"
                          + startrow
                          + "&Properties='" + enableDynamicGroups.TrimStart(new[] { ',' }) + "'"
                          + "&sourceid='" + sourceId + "'"
                          + refinersstring
                          + refinementfilterstring
                          + collapsespecificationstring
                          + sortliststring;

            return retString;
        }

        /// <summary>
        /// The collapse specification to use for groupings.
        /// </summary>
        /// <example>RefinableString11:ifnull(noop(),allResults),FilterSiteHierarchy:5(taghan),ManagedProperty7:ifnull(noop(),allResults)(LIST)</example>
        public string CollapseSpecification { get; set; }

        /// <summary>
        /// The comma separated list of refinable keys/values for this query.
        /// </summary>
        /// <example>FilterSiteHierarchy,FilterLevel1UrlMap,RefinableString11,ManagedProperty7</example>
        public string Refiners { get; set; }

        /// <summary>
        /// The refinements used for the query.
        /// </summary>
        /// <example>and(FilterSiteHierarchy:equals("/sites/Blog/Test/Test2"),ManagedProperty7:equals("SITE"))</example>
        public string RefinementFilters { get; set; }

    }

}
