/*
 * Builds the query string for a SharePoint REST search request from a search filter, and turns the
 * XML search results into items. GetSqlWhereForRestSearchQuery builds querytext from several
 * parts: the mask's where query, an optional hub-site DepartmentId clause, an application keyword
 * clause, one AND clause per active search control and a path restriction. It then appends paging,
 * sort, selected properties, stemming and duplicate flags, scope and refiners. A quoted "[Me]"
 * placeholder is replaced with the current user's title, which is fetched from the server.
 * ProcessSearchResults wraps each XML result in an SPSearchResultItem and keeps the collection's
 * field-name mappings keyed by lower-case names: placeholders are added first, then filled from
 * item fields, and unfilled ones are removed.
 */
using RallaVik.DMF.WPFExtensions.Search;
using log4net.Core;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Globalization;
using System.Xml.Linq;
using System.Threading;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.SharePoint.WebServices.DMF;
using Microsoft.SharePoint.Client;
using RallaVik.SharePoint.WebServices.Core;
using System.Web;


namespace RallaVik.DMF.LocalService.Search
{
    /// <summary>
    /// Common logic for search
    /// </summary>
    static  class SearchUtility
    {

        #region Search query generation

        /// <summary>
        /// Returns querytext plus URL parameters. Example with an empty where query, no other
        /// filters, start 0, count 10 and sort "write-": querytext='IsDocument:true
        /// '&amp;startrow=0&amp;rowlimit=10&amp;sortlist='write:descending'&amp;selectproperties='...',
        /// followed by the flag, scope and refiner parameters.
        /// </summary>
        internal static string GetSqlWhereForRestSearchQuery(SearchFilter currentFilter, string siteUrl, int start, int count, string refiners, string refinerToken, string sort)
        {
            string sqlWhere = "querytext='";
            if (string.IsNullOrEmpty(currentFilter.Mask.WhereQuery))
            {
                sqlWhere+= "IsDocument:true ";
            }
            else
            {
                sqlWhere += currentFilter.Mask.WhereQuery;
            }

            if (FilterByHubSiteIds(currentFilter))
            {
                // The web URL of the mask's server location has its trailing slash removed before
                // the child hub-site IDs are looked up.
                string hubSiteQueryString = GetHubSiteQueryString(LocalService.Utilities.LiteServerUtils.GetWebUrlFromUrl(currentFilter.Mask.ServerLocation).TrimEnd('/'), currentFilter.Mask.HubSiteId);
                sqlWhere = sqlWhere.TrimEnd(' ') + " (" + hubSiteQueryString + ")";
            }

            if (currentFilter.Mask.UseApplicationFilter)
            {
                // The application keyword clause is appended with no separator added here.
                sqlWhere += RallaVik.DMF.WPFExtensions.Search.QueryProcessing.GetApplicationKeywordQuery(currentFilter.Mask.IsFromOutlookSearchDialog, currentFilter.Mask.DomainFriendlyName, currentFilter.Mask.FileTypes, currentFilter.Mask.IgnoreFileTypeQuery);
            }

            var KeywordQuery = GetQueryStringFromSearchControls(currentFilter);

            // Trim removes the trailing space left by "IsDocument:true " before the control
            // clauses, each of which starts with " AND (".
            sqlWhere = sqlWhere.Trim() + " " + KeywordQuery;

            // Location and hub-site filtering exclude each other, so a hub-site search never gets
            // a path clause.
            if (CanAddPathRestriction(currentFilter))
            {

                // Non-ASCII characters are encoded before reserved URI characters are escaped.
                string path = SPOUtility.EscapeReservedUriCharacters(SPOUtility.EncodeNonAsciiPrintableCharacters(currentFilter.Mask.Location));

                sqlWhere += " AND (path:\"" + path + "\")";

            }

            if (sqlWhere.Contains("\"[Me]\""))
            {
                // The helper returns the name wrapped in quotes. The quotes are stripped here so
                // that only the bare name is escaped, and then they are added back. If the lookup
                // fails, the placeholder text itself is used.
                string userPhrase = ExchangePlaceholderWithUserName(siteUrl, "\"[Me]\"");
                string userName = userPhrase.Substring(1, userPhrase.Length - 2);
                sqlWhere = sqlWhere.Replace("\"[Me]\"", "\"" + SPOUtility.EscapeReservedUriCharacters(userName) + "\"");
            }

            // Closes the single quote opened by querytext='. Everything after this is a separate
            // URL parameter.
            sqlWhere += "'";

            sqlWhere = sqlWhere + "&startrow=" + start.ToString();
            sqlWhere = sqlWhere + "&rowlimit=" + count.ToString();

            // Only "write-" and "write+" add a sortlist. Any other value leaves the server's
            // default order.
            switch (sort)
            {
                case "write-":
                    sqlWhere += "&sortlist='write:descending'";
                    break;

                case "write+":
                    sqlWhere += "&sortlist='write:ascending'";
                    break;
            }

            IEnumerable<string> properties = GetSelectedProperties(currentFilter);

            sqlWhere = sqlWhere + "&selectproperties='" + string.Join(",", properties) + "'";

            DMFUtilities.Trace.WriteInformation("SearchClientOnly - Search query: " + sqlWhere);

            var sp = DMFUtilities.ServerCollection.Current[currentFilter.Mask.ServerLocation];
            // Dynamic groups are requested only when private groups are enabled and Is365 converts
            // to true. AddSearchScope decides where this string goes.
            string propertyString = sp.EnablePrivateGroups && Convert.ToBoolean(sp.Is365) ? "&Properties='EnableDynamicGroups:true'" : string.Empty;

            // bool.ToString gives "True" or "False", so the value is lower-cased for the REST
            // parameter.
            sqlWhere = sqlWhere + "&EnableStemming=" + currentFilter.Mask.EnableStemming.ToString().ToLowerInvariant();
            sqlWhere = sqlWhere + "&TrimDuplicates=" + currentFilter.Mask.TrimDuplicates.ToString().ToLowerInvariant();

            sqlWhere += "&enablequeryrules=false";

            sqlWhere += "&clienttype='AllResultsQuery'";

            sqlWhere = AddSearchScope(currentFilter, propertyString, sqlWhere);

            sqlWhere = AddRefinementFilters(refiners, refinerToken, sqlWhere);

            return sqlWhere;
        }

        /// <summary>
        /// Placeholders are added for the selected fields before the loop, so that
        /// RemoveNullFieldNameMappings can later drop any selected field that no result supplied.
        /// </summary>
        internal static void ProcessSearchResults(SearchFilter currentFilter, IDMFItemsCollection itemsCollection,IEnumerable<XElement> results)
        {
            //ensure fieldNameMappings has placeholders for all fields
            AddSearchFieldNameMappingsPlaceHolders(itemsCollection.FieldNameMappings,
                currentFilter.Mask.SelectedFields.Keys.ToList());

            foreach (XElement item in results)
            {
                int culture;

                try
                {
                    if (item == null)
                    {
                        continue;
                    }

                    // Uses the result's Culture element when it is present and non-empty. If the
                    // element is missing, empty, or not a name CultureInfo accepts, the catch
                    // falls back to the current thread culture.
                    if (item.Descendants("Culture").FirstOrDefault() !=null && 
                        !string.IsNullOrEmpty(item.Descendants("Culture").FirstOrDefault()?.Value.ToString()))
                    {
                        culture = new CultureInfo(item.Descendants("Culture").FirstOrDefault()?.Value.ToString()).LCID;
                    }
                    else
                    {
                        culture = Thread.CurrentThread.CurrentCulture.LCID;
                    }
                }
                catch
                {
                    culture = Thread.CurrentThread.CurrentCulture.LCID;
                }
                SPSearchResultItem thisRow = new SPSearchResultItem(item, currentFilter.Mask.SelectedFields, currentFilter.WebAppUrl, culture);
                itemsCollection.ItemsCollection.Add(thisRow);

                // When several items share a field, the mapping ends up holding the last item's
                // field object.
                EnsureFieldsInFieldNameMappings(itemsCollection.FieldNameMappings, thisRow.Fields);
            }

            RemoveNullFieldNameMappings(itemsCollection.FieldNameMappings);
        }

        /// <summary>
        /// Adds a null mapping for each selected field that is not already present. Existing
        /// entries, including non-null ones, are left as they are.
        /// </summary>
        internal static void AddSearchFieldNameMappingsPlaceHolders(IDictionary<string, FileItemField> fieldNameMappings, IList<string> searchSelectedFieldNames)
        {
            foreach (var searchFieldName in searchSelectedFieldNames)
            {
                var key = searchFieldName.ToLowerInvariant();
                if (!fieldNameMappings.ContainsKey(key))
                    fieldNameMappings.Add(key, null);
            }
        }

        /// <summary>
        /// Keys are lower-cased, so "Title" and "title" map to one entry. An existing entry is
        /// overwritten, so the last writer wins.
        /// </summary>
        internal static void EnsureFieldsInFieldNameMappings(IDictionary<string, FileItemField> fieldNameMappings, IDictionary<string, FileItemField> itemFields)
        {
            foreach (var itemField in itemFields)
            {
                var key = itemField.Key.ToLowerInvariant();
                if (!fieldNameMappings.ContainsKey(key))
                {
                    fieldNameMappings.Add(key, itemField.Value);
                }
                else
                {
                    fieldNameMappings[key] = itemField.Value;
                }
            }
        }

        internal static void RemoveNullFieldNameMappings(IDictionary<string, FileItemField> fieldNameMappings)
        {
            // Keys are collected first because removing from a dictionary while enumerating it
            // throws InvalidOperationException.
            var keysToRemove = new List<string>();
            foreach (var fieldNameMapping in fieldNameMappings)
            {
                if (fieldNameMapping.Value == null)
                    keysToRemove.Add(fieldNameMapping.Key);
            }
            foreach (var keyToRemove in keysToRemove)
            {
                fieldNameMappings.Remove(keyToRemove);
            }
        }
        /// <summary>
        /// Adds a default text-typed FileItemField for each selected field with no mapping yet.
        /// Existing mappings are not replaced. The schema XML is null when the collection has no
        /// list.
        /// </summary>
        internal static void AddFieldNameMappingsFromSearchMaskFields(SearchFilter currentFilter, IDMFItemsCollection items)
        {
            foreach (var field in currentFilter.Mask.SelectedFields)
            {
                var key = field.Key.ToLowerInvariant();
                if (!items.FieldNameMappings.ContainsKey(key))
                {
                    items.FieldNameMappings.Add(key,
                        new FileItemField(key, field.Value.DisplayName, "", "string", key, Guid.Empty, false, "", "Text",
                            Convert.ToInt32(items.CultureID), items?.List?.GetFieldSchemaXml(key), false, false));
                }
            }
        }
        /// <summary>
        /// Replaces the placeholder in the first QueryText element of the
        /// urn:Microsoft.Search.Query namespace. Any failure, including a missing QueryText
        /// element, is logged and the original XML is returned.
        /// </summary>
        internal static string ExchangePlaceholderWithUserNameInSearchQueryXml(string siteUrl, string searchQueryXml)
        {
            try
            {
                var xd = XDocument.Parse(searchQueryXml);
                var queryTextEl = xd.Descendants("{urn:Microsoft.Search.Query}QueryText").FirstOrDefault();
                string queryText = queryTextEl?.Value;
                var sqTextWithUserName = ExchangePlaceholderWithUserName(siteUrl, queryText);
                xd.Descendants("{urn:Microsoft.Search.Query}QueryText").FirstOrDefault().Value = sqTextWithUserName;
                return xd.ToString();

            }
            catch (Exception ex)
            {

                DMFUtilities.Trace.WriteError(string.Format("Exception while trying to insert user name into search query xml: '{0}', SiteUrl: '{1}', Exception: {2}", searchQueryXml, siteUrl, ex));

                return searchQueryXml;
            }
        }

     

        /// <summary>
        /// Contacts the server only when the quoted "[Me]" placeholder is present. Every occurrence
        /// is then replaced with the current user's Title in quotes. On any exception it logs and
        /// returns the input unchanged.
        /// </summary>
        internal static string ExchangePlaceholderWithUserName(string siteURL, string queryText)
        {
            string sqText = queryText;
            try
            {
                if (queryText.Contains("\"[Me]\""))
                {
                    using (miveRenClientContext context = new miveRenClientContext(siteURL, false))
                    {
                        Web web = context.Web;
                        context.Load(web.CurrentUser);
                        context.ExecuteQuery();
                        sqText = queryText.Replace("\"[Me]\"", "\"" + web.CurrentUser.Title + "\"");
                    }
                }
            }
            catch (Exception ex)
            {

                DMFUtilities.Trace.WriteError(string.Format("Exception while trying to insert user name into SQL search query: '{0}', SiteUrl: '{1}', Exception: {2}", queryText, siteURL, ex));

                return queryText;
            }

            return sqText;
        }

        private static bool FilterByHubSiteIds(SearchFilter currentFilter)
        {
            return currentFilter.Mask.HubSiteId != Guid.Empty;
        }

        private static bool CanAddPathRestriction(SearchFilter currentFilter)
        {
            // A path restriction needs a non-empty location and no hub-site ID.
            return !string.IsNullOrEmpty(currentFilter.Mask.Location) && FilterByHubSiteIds(currentFilter) == false;
        }

        private static string GetHubSiteQueryString(string webUrl, Guid hubSiteId)
        {
            // Blocks the calling thread until the asynchronous child hub-site lookup finishes.
            var departmentIds = AsyncUtility.RunSync(() => LocalService.Utilities.HubSiteUtility.GetAllChildHubSiteIdsAsync(webUrl, hubSiteId));

            var sb = new StringBuilder();

            foreach (var departmentId in departmentIds)
            {
                // The triple braces emit literal braces around the ID, as in DepartmentId:"{id}".
                var departmentString = $"DepartmentId:\"{{{departmentId}}}\"";
                // Joins the child department IDs with "OR". Example: two IDs give
                // DepartmentId:"{a}" OR DepartmentId:"{b}". If there are no IDs this returns an
                // empty string, and the caller then adds "()".
                sb.Append(sb.Length > 0 ? " OR " + departmentString : departmentString);
            }

            return sb.ToString();
        }


        /// <summary>
        /// Each control that has a value adds " AND (clause)". A date control that is enabled adds
        /// its clause even without a value.
        /// </summary>
        private static string GetQueryStringFromSearchControls(SearchFilter currentFilter)
        {
            var keywordQuery = new StringBuilder();

            foreach (ISearchControlDefinition c in currentFilter.Mask.Controls)
            {
                bool searchControlEnabled;

                if (c.HasValue())
                {
                    searchControlEnabled = true;
                }
                else
                {
                    searchControlEnabled = c is DateSearchControlDef dateSearchControl && dateSearchControl.Enabled;
                }

                if (searchControlEnabled)
                {
                    string localKeywordQuery = NormalizeKeywordQuery(GetControlKeywordValue(c), c);
                    keywordQuery.Append(" AND (" + localKeywordQuery + ")");
                }
            }

            return keywordQuery.ToString();
        }

        #region GetSelectedProperties

        /// <summary>
        /// The five fixed properties always come first. Selected field names are added only if they
        /// are not already in the list, compared ignoring case; for example, selecting "title" and
        /// "Author" adds only Author.
        /// </summary>
        private static IEnumerable<string> GetSelectedProperties(SearchFilter currentFilter)
        {

            List<string> selectedProperties = new List<string> { "Title", "FileName", "listid", "contenttypeid", "DefaultEncodingURL" };

            foreach (var fld in currentFilter.Mask.SelectedFields.Where(fld => !selectedProperties.Contains(fld.Value.Name, StringComparer.OrdinalIgnoreCase)))
            {
                selectedProperties.Add(fld.Value.Name);
            }

            return selectedProperties;
        }

        #endregion

        #region NormalizeKeywordQuery

        /// <summary>
        /// If any external custom search field has a FieldType equal to the control's Type, the
        /// control's raw string Value is used instead of its keyword form. A failed cast is logged,
        /// and ToKeyword is used instead.
        /// </summary>
        private static string GetControlKeywordValue(ISearchControlDefinition c)
        {
            try
            {
                return DMFUtilities.ExternalSearchFieldHelper.ExternalCustomSearchFields.Where(f => f.FieldType.Equals(c.Type, StringComparison.OrdinalIgnoreCase)).Any()
                    ? ((SearchControlDefinition<string>)c).Value 
                    : c.ToKeyword();
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning(ex.ToString());
                return c.ToKeyword();
            }
        }
        private static string NormalizeKeywordQuery(string keywordQuery, ISearchControlDefinition c)
        {
            // "%" must be escaped before the other %xx replacements below, or "#" would end up as
            // %2523. Single quotes are doubled because the text sits inside querytext='...'.
            keywordQuery = keywordQuery.Trim()
                 .Replace("%", "%25")
                 .Replace("'", "''");

            //handle # and & and ' in filenames
            keywordQuery = keywordQuery.Replace("#", "%23");
            // This runs before the "<" and ">" entity steps, so the "&" in "&lt;" and "&gt;" is
            // not encoded.
            keywordQuery = keywordQuery.Replace("&", "%26");
            keywordQuery = keywordQuery.Replace("$", "%24");
            keywordQuery = keywordQuery.Replace("@", "%40");
            keywordQuery = keywordQuery.Replace("!", "%21");
            // UrlEncode("+") yields "%2B", so a literal plus is not read as a space in the URL.
            keywordQuery = keywordQuery.Replace("+", HttpUtility.UrlEncode("+"));

            // Enabled date controls only get their quoted boolean tokens unquoted. Advanced
            // boolean controls get no changes past the character escaping above.
            if (c is DateSearchControlDef dateSearchControl && dateSearchControl.Enabled)
            {
                keywordQuery = keywordQuery.Replace("'\\!false'", "!false");
                keywordQuery = keywordQuery.Replace("'\\!true'", "!true");
                keywordQuery = keywordQuery.Replace("'\\true'", "true");
                keywordQuery = keywordQuery.Replace("'\\false'", "false");
            }
            else if (!(c is AdvancedBooleanSearchControlDef))
            {
                keywordQuery = keywordQuery.Replace("'\\!false'", "!false");
                keywordQuery = keywordQuery.Replace("'\\!true'", "!true");
                keywordQuery = keywordQuery.Replace("'\\true'", "true");
                keywordQuery = keywordQuery.Replace("'\\false'", "false");
                // The '=' to ':' step must run before the '&lt;:' and '&gt;:' steps, which turn
                // the converted '<=' and '>=' back into comparisons. Example: "Size>=5" becomes
                // "Size&gt;=5".
                keywordQuery = keywordQuery.Replace("=", ":");
                // Removes a space after the colon. For example, "Size = 5" becomes "Size : 5" and
                // then "Size :5".
                keywordQuery = keywordQuery.Replace(": ", ":");
                keywordQuery = keywordQuery.Replace("<", "&lt;");
                keywordQuery = keywordQuery.Replace(">", "&gt;");
                keywordQuery = keywordQuery.Replace("&lt;:", "&lt;=");
                keywordQuery = keywordQuery.Replace("&gt;:", "&gt;=");
            }

            return keywordQuery;
        }

        #endregion

        #region AddSearchScope

        /// <summary>
        /// An empty scope or "All Sites" uses the local results source. Otherwise the scope text is
        /// appended as its own parameter.
        /// </summary>
        private static string AddSearchScope(SearchFilter currentFilter, string propertyString, string sqlWhere)
        {
            if (string.IsNullOrEmpty(currentFilter.Mask.scope) || currentFilter.Mask.scope == "All Sites")
            {
                // use localresultsid
                sqlWhere = sqlWhere + "&sourceid='" + LocalService.Service.SearchRequestUrl.LocalResultsSourceId + "'" + propertyString;
            }
            else
            {
                if (currentFilter.Mask.scope.StartsWith("properties"))
                {
                    // For a properties scope, trailing quotes are trimmed so propertyString sits
                    // inside the value before the quote is closed again. With an empty
                    // propertyString, "properties='X'" becomes "&properties='X'".
                    sqlWhere = sqlWhere + "&" + currentFilter.Mask.scope.TrimEnd('\'') + propertyString + "'";
                }
                else
                {
                    sqlWhere = sqlWhere + "&" + currentFilter.Mask.scope + propertyString;
                }
            }

            return sqlWhere;
        }

        #endregion

        #region AddRefinementFilters

        /// <summary>
        /// Each parameter is added only when its value is non-empty, and the values are inserted as
        /// given, with no escaping here.
        /// </summary>
        private static string AddRefinementFilters(string refiners, string refinerToken, string sqlWhere)
        {
            if (!string.IsNullOrEmpty(refiners))
            {
                sqlWhere = sqlWhere + "&refiners='" + refiners + "'";
            }

            if (!string.IsNullOrEmpty(refinerToken))
            {
                sqlWhere = sqlWhere + "&refinementfilters='" + refinerToken + "'";
            }

            return sqlWhere;
        }

        #endregion

        #endregion
    }
}
