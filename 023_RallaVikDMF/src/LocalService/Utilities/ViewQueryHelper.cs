/*
 * Builds and edits CAML view XML for SharePoint list queries. CreateViewQuery parses a view's
 * query, or a default order by file name, and folds the caller's filter into its Where and
 * OrderBy. It then adjusts ordering for the list view threshold or the folder display settings,
 * and wraps the result with scope, view fields and row limit. Filters are merged one at a time:
 * the current Where's first child is combined with the new condition under And or Or, so call
 * order decides how the tree nests. Column, key, file type, content type and managed metadata
 * filters each map a field type to a comparison element, and the metadata filter first looks up
 * term ids over REST. Other helpers build fixed view XML for folder listings, read ordering out of
 * a query, and edit query strings for list data requests.
 */
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Types;
using RallaVik.DMF.Utilities;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.Types.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security;
using System.Text;
using System.Xml;
using System.Xml.Linq;

namespace RallaVik.DMF.LocalService.Utilities
{
    /// <summary>
    /// Every member is static and works on the XML or strings passed in, apart from the settings
    /// read through DMFUtilities and the REST call made for metadata terms.
    /// </summary>
    public static class ViewQueryHelper
    {
        /// <summary>
        /// Used as the paged row limit when looking up subfolders by name in
        /// GetViewXmlForSubFoldersFiltered.
        /// </summary>
        internal const int ListViewThreshold = 5000;
        /// <summary>
        /// Fallback ordering used when a view has no query text: the 365 form orders on
        /// FileLeafRef.Name and the other form on FileLeafRef, as chosen by GetSimpleViewQuery.
        /// </summary>
        private const string Simple365ViewQuery = "<OrderBy><FieldRef Name=\"FileLeafRef.Name\" /></OrderBy>";
        private const string SimpleNon365ViewQuery = "<OrderBy><FieldRef Name=\"FileLeafRef\" /></OrderBy>";
        private const string WhereElementName = "Where";
        private const string LookupIdAttributeName = "LookupId";
        private const string ComputedValueType = "Computed";
        private const string DateTimeValueType = "DateTime";
        /// <summary>
        /// Appended to the ViewFields of every query that CreateViewQuery builds, after the view's
        /// own or the filter's columns, whatever those already contain.
        /// </summary>
        internal static List<string> ExtraViewFields { get; } = new List<string>
        {
            "DocIcon",
            "GUID",
            "IconOverlay",
            "Id",
            "Modified",
            "Title",
            "UniqueId",
            "ProgId",
            "_ComplianceFlags",
            "_dlc_DocId",
            "_IsRecord",
            "_vti_ItemHoldRecordStatus",
            "_UIVersionString",
            "URL"
        };
        /// <summary>
        /// Rebuilt from ExtraViewFields on every read, so a change to that list shows up in the
        /// next query built.
        /// </summary>
        private static string ExtraViewFieldsSchemaXml
        {
            get
            {
                return GetViewFields(ExtraViewFields);
            }
        }

        /// <summary>
        /// Returns a full View element holding the Scope attribute, ViewFields, the merged query
        /// and an optional RowLimit. A pageSize of 0 omits RowLimit and also forces GroupBy
        /// elements to collapse. The four ordering branches exclude each other and are tried in
        /// this order: the threshold override, the never-show-folders setting, folders-first, then
        /// flat recursive views. On any exception it logs and returns the view's own query text, or
        /// an empty string, instead of a View element.
        /// </summary>
        public static string CreateViewQuery(ServiceTypes.Rest.View view, SPListFilter filter, IList<miveRenField> fields, int pageSize, bool overrideForLvtSituation, bool showFoldersFirst)
        {
            try
            {
                // is365 decides both the default ordering field and which file name fields count
                // as safe to order by under the threshold.
                bool is365 = DMFUtilities.ServerUtils.Is365(filter.WebAppUrl);
                // A blank view query is replaced by the simple order-by-file-name query before
                // parsing.
                XDocument viewQueryDocument = GetViewQueryDocument(
                    string.IsNullOrWhiteSpace(view.ViewQuery) ? GetSimpleViewQuery(is365) : view.ViewQuery);
                // Filters go in before the ordering branches so that those branches wrap or
                // replace the Where and OrderBy that the filters produced.
                AddFiltersToQuery(filter, fields, viewQueryDocument.Root, pageSize == 0);

                // A navigation term forces RecursiveAll and the flat view flag picks Recursive or
                // Default; otherwise the view's own scope stands.
                var viewScope = GetCurrentViewScopeFromFilter(filter, view.Scope);

                if (overrideForLvtSituation)
                {
                    // Replaces the whole ordering with one field that should not hit the list view
                    // threshold, and drops GroupBy.
                    EnsureSafeOrderByFieldForLvtSituations(viewQueryDocument, fields, filter, viewScope, is365);
                }
                else if (
                    DMFUtilities.DMFSettings.Current.DisplayFoldersInFileList.Value == ServiceTypes.DisplayFoldersInFileListOption.Never &&
                    viewScope != ViewScope.Recursive)
                {
                    // Keeps only items whose ContentTypeId begins with 0x0101, ANDed with any
                    // condition already present; this is skipped in Recursive scope.
                    AddFilterValueToQueryXml(
                        viewQueryDocument.Root,
                        internalName: "ContentTypeId",
                        fieldType: "ContentTypeId",
                        columnFilterValue: "0x0101");
                }
                else if (showFoldersFirst && viewScope != ViewScope.Recursive)
                {
                    // Applies the filter's sort direction to the matching GroupBy field, then puts
                    // FSObjType descending at the front of OrderBy so rows are split by that value
                    // before any other sort.
                    AddOrderByAscendingDescendingForGroupedViews(viewQueryDocument.Root, filter.OrderBy, filter.SortAscending);
                    AddOrderByElementToQuery(viewQueryDocument, "FSObjType", false, true, false);
                }
                else if (viewScope == ViewScope.Recursive)
                {
                    // In a recursive scope a true flat view flag adds FSObjType equal to 0; a null
                    // or false flag adds nothing.
                    if (filter.IsFlatView.HasValue)
                    {
                        if (filter.IsFlatView.Value)
                        {
                            AddFilterValueToQueryXml(
                                viewQueryDocument.Root,
                                internalName: "FSObjType",
                                fieldType: "Integer",
                                columnFilterValue: "0");
                        }
                    }
                }

                // DisableFormatting keeps the query on one line with no added whitespace.
                string queryDoc = viewQueryDocument.ToString(SaveOptions.DisableFormatting);

                string paged = view.Paged ? "TRUE" : "FALSE";
                // Example: pageSize 30 on a paged view gives <RowLimit Paged="TRUE">30</RowLimit>,
                // while 0 gives an empty string.
                string rowLimitElement = pageSize == 0 ? "" : $"<RowLimit Paged=\"{paged}\">{pageSize}</RowLimit>";

                string scope = GetViewScopeAsString(viewScope);
                // Columns chosen in the filter take the place of the view's own field list;
                // ExtraViewFields are added either way.
                string viewFieldsSchemaXml = filter.Columns.Any() ?
                        GetViewFields(filter.Columns) :
                        view.ViewFields.SchemaXml;

                // The query document's root, usually Query, is inserted as it is, between
                // ViewFields and RowLimit.
                return $"<View Scope=\"{scope}\"><ViewFields>{viewFieldsSchemaXml}{ExtraViewFieldsSchemaXml}</ViewFields>{queryDoc}{rowLimitElement}</View>";
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError("An Exception occurred attempting to combine the filer and the view query. Falling back to default view query. Exception Message:" + ex.Message + " StackTrace:" + ex.StackTrace);
                // The fallback carries none of the filter's conditions, ordering or row limit.
                return view.ViewQuery ?? string.Empty;
            }
        }

        private static string GetSimpleViewQuery(bool is365)
        {
            if (!is365) return SimpleNon365ViewQuery;
            return Simple365ViewQuery;
        }
        /// <summary>
        /// Names are inserted without XML escaping. Example: Title and Modified give &lt;FieldRef
        /// Name="Title" /&gt;&lt;FieldRef Name="Modified" /&gt;, and an empty list gives an empty
        /// string.
        /// </summary>
        internal static string GetViewFields(IList<string> fieldNames)
        {
            var viewFields = new StringBuilder();

            foreach (var field in fieldNames)
            {
                viewFields.Append("<FieldRef Name=\"" + field + "\" />");
            }

            return viewFields.ToString();
        }
        /// <summary>
        /// Client object model twin of the SPListFilter overload below, taking the presence of a
        /// navigation term and the flat flag directly. A navigation term wins over the flat flag.
        /// </summary>
        internal static Microsoft.SharePoint.Client.ViewScope GetCurrentViewScopeFromFilter(bool hasNavigationTerm, bool? isFlatView, Microsoft.SharePoint.Client.ViewScope originalViewScope)
        {
            if (hasNavigationTerm) return Microsoft.SharePoint.Client.ViewScope.RecursiveAll;

            if (!isFlatView.HasValue)
            {
                return originalViewScope;
            }

            if (!isFlatView.Value)
            {
                return Microsoft.SharePoint.Client.ViewScope.DefaultValue;
            }

            return Microsoft.SharePoint.Client.ViewScope.Recursive;
        }
        /// <summary>
        /// Same rules for the service's own ViewScope: a navigation term gives RecursiveAll, a null
        /// flat flag keeps originalViewScope, false gives DefaultValue and true gives Recursive.
        /// </summary>
        internal static ViewScope GetCurrentViewScopeFromFilter(SPListFilter filter, ViewScope originalViewScope)
        {
            if ((filter.NavigationTerm == null) == false) return ViewScope.RecursiveAll;
            if (!filter.IsFlatView.HasValue)
            {
                return originalViewScope;
            }

            if (!filter.IsFlatView.Value)
            {
                return ViewScope.DefaultValue;
            }

            return ViewScope.Recursive;
        }

        /// <summary>
        /// Returns null only for a null or empty string. Unparsable text comes back from
        /// TryParseViewXmlString as an empty XDocument, so a non-null result can still have a null
        /// Root.
        /// </summary>
        public static XDocument GetViewQueryDocument(string viewQuery)
        {
            if (string.IsNullOrEmpty(viewQuery)) return null;
            var result = TryParseViewXmlString(viewQuery);
            if (result != null) return result;
            return null;
        }
        /// <summary>
        /// Maps the scope to the text the View Scope attribute takes; DefaultValue and any other
        /// value become Default.
        /// </summary>
        public static string GetViewScopeAsString(ViewScope scope)
        {

            switch (scope)
            {
                case ViewScope.Recursive:
                    return "Recursive";
                case ViewScope.RecursiveAll:
                    return "RecursiveAll";
                case ViewScope.FilesOnly:
                    return "FilesOnly";
                default:
                    return "Default";
            }
        }
        /// <summary>
        /// When the filter carries PageInfo, that text becomes the whole query string with only the
        /// search parameter added, so rowLimit and the folder are ignored. Otherwise it builds
        /// ?RowLimit=n&amp;RootFolder=path plus the optional search. Example: rowLimit 30 and
        /// folder /sites/a/Shared Documents give
        /// ?RowLimit=30&amp;RootFolder=/sites/a/Shared%20Documents.
        /// </summary>
        internal static string GetRenderListDataQueryString(SPListFilter filter, string folderServerRelativeUrl, int rowLimit)
        {
            if (!string.IsNullOrWhiteSpace(filter.PageInfo))
            {
                return $"{filter.PageInfo}{GetInplaceSearchQueryParameter(filter.InplaceSearchText)}";
            }
            var queryString = new StringBuilder();
            queryString.Append($"?RowLimit={rowLimit}");
            // EscapeDataString encodes slashes as %2F; turning them back keeps the folder readable
            // as a path while spaces and other characters stay encoded.
            queryString.Append(
                $"&RootFolder={Uri.EscapeDataString(folderServerRelativeUrl).Replace("%2F", "/")}");
            queryString.Append(GetInplaceSearchQueryParameter(filter.InplaceSearchText));
            return queryString.ToString();
        }
        /// <summary>
        /// Example: the text a b gives &amp;InplaceSearchQuery=a%20b. Blank or null text gives an
        /// empty string, so the result can always be appended.
        /// </summary>
        internal static string GetInplaceSearchQueryParameter(string searchText)
        {
            return !string.IsNullOrWhiteSpace(searchText) ?
                $"&InplaceSearchQuery={Uri.EscapeDataString(searchText)}" :
                string.Empty;
        }
        /// <summary>
        /// Strips any mix of leading spaces, question marks and ampersands, then trailing
        /// ampersands. Setting i to -1 restarts the scan at the first character kind after each
        /// trim, since trimming one kind can expose another. Example: ' ?&amp;a=1&amp;' trims to
        /// '?&amp;a=1&amp;', then '&amp;a=1&amp;', then 'a=1&amp;', and TrimEnd gives a=1. Trailing
        /// spaces are kept.
        /// </summary>
        internal static string NormalizeQueryStringParameters(string queryStringParameters)
        {
            if (string.IsNullOrWhiteSpace(queryStringParameters)) return string.Empty;

            char[] charsToTrim = { ' ', '?', '&' };

            for (var i = 0; i < charsToTrim.Length; i++)
            {
                if (!queryStringParameters.StartsWith(charsToTrim[i].ToString())) continue;
                queryStringParameters = queryStringParameters.TrimStart(charsToTrim[i]);
                i = -1;
            }

            return queryStringParameters.TrimEnd('&');
        }
        internal static string RemoveQueryStringParameter(string queryString, string parameterName)
        {
            return RemoveQueryStringParameters(queryString, new List<string> { parameterName });
        }
        /// <summary>
        /// Splits on &amp;, drops every part that starts with one of the names followed by =, and
        /// joins the rest, restoring a leading ? if there was one. Matching is by case-sensitive
        /// prefix, so removing RootFolder keeps RootFolderX=1. Example: removing RootFolder from
        /// ?RowLimit=30&amp;RootFolder=/x&amp;Paged=TRUE gives ?RowLimit=30&amp;Paged=TRUE.
        /// </summary>
        internal static string RemoveQueryStringParameters(string queryString, IList<string> parameterNames)
        {
            bool containsStartingQuestionMark = false;
            if (queryString.StartsWith("?"))
            {
                containsStartingQuestionMark = true;
                queryString = queryString.TrimStart(new[] { '?' });
            }

            // StringSplitOptions.None keeps empty parts, so doubled ampersands survive the rejoin.
            var parameters = queryString.Split(new[] { "&" }, StringSplitOptions.None);
            var newParameters = new List<string>(parameters);

            foreach (var param in parameters)
            {
                var exactMatch = false;
                foreach (var parameterName in parameterNames)
                {
                    if (!param.StartsWith(parameterName + "=")) continue;
                    exactMatch = true;
                    break;
                }
                if (exactMatch == false) continue;
                // Remove takes the first equal entry; because the loop visits every part, each
                // repeated copy of a matched parameter is removed in turn.
                newParameters.Remove(param);
            }

            queryString = string.Join("&", newParameters.ToArray());
            return containsStartingQuestionMark == false ? queryString : $"?{queryString}";
        }
        /// <summary>
        /// Prefixing &amp; lets a RootFolder parameter at the very start pass the same test as one
        /// in the middle. The parameter is appended only when it is absent and the folder is not
        /// blank. Example: RowLimit=30 with /a/b c gives RowLimit=30&amp;RootFolder=/a/b%20c.
        /// </summary>
        internal static string EnsureRootFolderQueryStringParameter(string queryStringParameters, string folderServerRelativeUrl)
        {
            if (("&" + queryStringParameters).Contains("&RootFolder=") == false &&
                string.IsNullOrWhiteSpace(folderServerRelativeUrl) == false)
            {
                queryStringParameters = queryStringParameters +
                    "&RootFolder=" + Uri.EscapeDataString(folderServerRelativeUrl).Replace("%2F", "/");
            }

            return queryStringParameters;
        }

        /// <summary>
        /// used to determine if the user has supplied a query that uses GroupBy
        /// </summary>
        public static bool ViewQueryContainsGroupByElements(XElement viewQryRoot, bool removeElements)
        {
            var groupByEls = viewQryRoot.Descendants("GroupBy");
            if (groupByEls != null)
            {
                // When removeElements is set, every GroupBy element anywhere under the root is
                // removed, not only the first.
                if (removeElements) groupByEls.Remove();
                return true;
            }

            return false;
        }
        /// <summary>
        /// A null view counts as not grouped.
        /// </summary>
        public static bool IsGroupedView(View view)
        {
            return view != null && IsGroupedView(view.ViewQuery);
        }
        /// <summary>
        /// Checks the raw text for a closing GroupBy tag without parsing; a blank query is not
        /// grouped.
        /// </summary>
        public static bool IsGroupedView(string viewQuery)
        {
            return !string.IsNullOrWhiteSpace(viewQuery) && viewQuery.Contains(@"</GroupBy>");
        }

        /// <summary>
        /// Sets the first sort field of a query. An empty query gives just an OrderBy element.
        /// Otherwise the query is parsed, wrapped in Query when needed; an OrderBy is added if none
        /// exists, or its first node is replaced; then the Query tags are stripped from the output.
        /// Example: &lt;OrderBy&gt;&lt;FieldRef Name="A" /&gt;&lt;/OrderBy&gt; with B ascending
        /// becomes &lt;OrderBy&gt;&lt;FieldRef Name="B" Ascending="TRUE" /&gt;&lt;/OrderBy&gt;. On
        /// an exception it logs and returns the simple OrderBy alone.
        /// </summary>
        public static string UpdateOrCreateSimpleViewQuery(string viewQuery, string orderBy, bool sortAscending)
        {
            try
            {
                if (string.IsNullOrEmpty(viewQuery))
                {
                    return GetSimpleOrderByElement(orderBy, sortAscending);
                }

                var el = GetViewQueryDocument(viewQuery);

                string fieldRefEl = GetFieldRefElementString(orderBy, sortAscending);
                var orderByEl = el.Root?.Elements("OrderBy").FirstOrDefault();
                if (orderByEl == null)
                {
                    // A blank orderBy yields an empty FieldRef string, and then no empty OrderBy
                    // is added.
                    if (!string.IsNullOrEmpty(fieldRefEl))
                    {
                        el.Root?.Add(XElement.Parse("<OrderBy>" + fieldRefEl + "</OrderBy>"));
                    }
                }
                else
                {
                    UpdateOrderByElement(orderByEl, orderBy, sortAscending);
                }
                // Only the Query tags are removed, so a query passed in as a full View element
                // keeps its View wrapper.
                return el.ToString(SaveOptions.DisableFormatting).Replace("</Query>", string.Empty).Replace("<Query>", string.Empty);
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError($"Exception occurred while trying to update view query '{viewQuery}' with orderBy '{orderBy}': {e}");
                return GetSimpleOrderByElement(orderBy, sortAscending);
            }
        }
        /// <summary>
        /// A blank orderBy gives &lt;OrderBy&gt;&lt;/OrderBy&gt;, since the FieldRef string is then
        /// empty.
        /// </summary>
        private static string GetSimpleOrderByElement(string orderBy, bool sortAscending)
        {
            return $"<OrderBy>{GetFieldRefElementString(orderBy, sortAscending)}</OrderBy>";
        }
        /// <summary>
        /// Example: Title, descending, gives &lt;FieldRef Name="Title" Ascending="FALSE" /&gt;. The
        /// name is inserted unescaped, and a blank name gives an empty string.
        /// </summary>
        private static string GetFieldRefElementString(string orderBy, bool sortAscending)
        {
            if (string.IsNullOrWhiteSpace(orderBy)) return string.Empty;
            var sortVal = sortAscending ? "TRUE" : "FALSE";
            return $"<FieldRef Name=\"{orderBy}\" Ascending=\"{sortVal}\" />";
        }

        /// <summary>
        /// This method is a best effort to parse a view query xml string, if it fails it returns an empty XDocument
        /// </summary>
        /// <param name="viewQuery"></param>
        /// <returns>returns XDocument and inner XElement can be null for empty view query string</returns>
        private static XDocument TryParseViewXmlString(string viewQuery)
        {
            if (string.IsNullOrEmpty(viewQuery))
            {
                DMFUtilities.Trace.WriteWarning("viewQuery string value is null or empty. unable to parse into XDocument. Returning new XDocument");
                return new XDocument();
            }
            try
            {
                // Text that is neither a View nor already closed by a Query tag is wrapped in
                // Query, so a bare run of sibling elements such as Where and OrderBy, which has no
                // single root, still parses.
                if (!viewQuery.StartsWith("<View") && !viewQuery.Contains("</Query>"))
                {
                    viewQuery = "<Query>" + viewQuery + "</Query>";
                }
                return XDocument.Parse(viewQuery);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"An Exception occurred attempting to parse viewQuery: {viewQuery} \tException Message: " + ex.Message);
            }
            return new XDocument();
        }
        /// <summary>
        /// Replaces the first node of the OrderBy with the new FieldRef and leaves later sort
        /// fields in place; a blank field name leaves the element unchanged.
        /// </summary>
        private static void UpdateOrderByElement(XContainer orderByElement, string fieldName, bool ascending)
        {
            if (string.IsNullOrWhiteSpace(fieldName)) return;

            orderByElement.FirstNode.Remove();
            var fieldref = XElement.Parse(GetFieldRefElementString(fieldName, ascending));
            orderByElement.AddFirst(fieldref);
        }
        /// <summary>
        /// Puts fieldName into the first OrderBy directly under the root. With no OrderBy, one is
        /// appended. With replaceExistingOrders, the old OrderBy is removed and a single-field one
        /// appended. Otherwise a missing field is added first or last; an existing field that is
        /// not first is moved to the front when addAsFirst is set; in the remaining case only its
        /// Ascending value changes. Example: OrderBy(Title) with FSObjType, descending and first,
        /// gives OrderBy(FSObjType FALSE, Title).
        /// </summary>
        private static void AddOrderByElementToQuery(XDocument queryDoc, string fieldName, bool ascending, bool addAsFirst, bool replaceExistingOrders)
        {
            if (string.IsNullOrWhiteSpace(fieldName)) return;

            if (queryDoc?.Root == null) return;

            var fieldrefString = GetFieldRefElementString(fieldName, ascending);
            var orderByEl = queryDoc.Root.Elements("OrderBy").FirstOrDefault();
            if (orderByEl == null)
            {
                queryDoc.Root.Add(XElement.Parse("<OrderBy>" + fieldrefString + "</OrderBy>"));
            }
            else if (replaceExistingOrders)
            {
                orderByEl.Remove();
                queryDoc.Root.Add(XElement.Parse("<OrderBy>" + fieldrefString + "</OrderBy>"));
            }
            else
            {
                var existingFieldRefEl = TryGetFieldRefElementFromFieldInternalName(orderByEl, fieldName, out var existingFieldRef);
                if (!existingFieldRefEl)
                {
                    var element = XElement.Parse(fieldrefString);
                    if (addAsFirst)
                    {
                        orderByEl.AddFirst(element);
                    }
                    else
                    {
                        orderByEl.Add(element);
                    }
                    return;
                }

                // the field is already ordered on but is not the first one
                if (addAsFirst && existingFieldRef.NodesBeforeSelf().Any())
                {
                    // The moved field is rebuilt from scratch, so it takes the new direction and
                    // loses any other attributes it had.
                    existingFieldRef.Remove();
                    orderByEl.AddFirst(XElement.Parse(fieldrefString));
                    return;
                }

                // Reached when the field is present and either already first or addAsFirst is off;
                // the direction is set in place, keeping other attributes.
                var sortVal = ascending ? "TRUE" : "FALSE";
                var ascAttr = existingFieldRef.Attribute("Ascending");
                if (ascAttr != null)
                {
                    ascAttr.Value = sortVal;
                }
                else
                {
                    existingFieldRef.Add(new XAttribute("Ascending", sortVal));
                }
            }
        }
        /// <summary>
        /// Looks only at direct FieldRef children, compares Name exactly with case, and returns the
        /// first match.
        /// </summary>
        private static bool TryGetFieldRefElementFromFieldInternalName(XElement fieldRefsRoot, string internalFieldName, out XElement fieldRefElement)
        {
            var foundEl = fieldRefsRoot.Elements("FieldRef").FirstOrDefault(el =>
                         {
                             var nameAttr = el.Attribute("Name");
                             return nameAttr != null && nameAttr.Value == internalFieldName;
                         });
            if (foundEl != null)
            {
                fieldRefElement = foundEl;
                return true;
            }

            fieldRefElement = null;
            return false;
        }
        /// <summary>
        /// Only touches a FieldRef already in the first GroupBy; if the sort field is not grouped
        /// on, nothing changes. It writes True or False in mixed case, unlike the upper-case values
        /// used in OrderBy.
        /// </summary>
        private static void AddOrderByAscendingDescendingForGroupedViews(XElement viewQryRoot, string fieldName, bool ascending)
        {
            var groupByEl = GetGroupByViewQueryElement(viewQryRoot);
            if (groupByEl == null) return;

            var foundEl = TryGetFieldRefElementFromFieldInternalName(groupByEl, fieldName, out var fieldRefElement);
            if (!foundEl) return;

            var ascendingString = ascending ? "True" : "False";
            var ascendingAttribute = fieldRefElement.Attribute("Ascending");

            if (ascendingAttribute != null)
            {
                ascendingAttribute.Value = ascendingString;
            }
            else
            {
                fieldRefElement.Add(new XAttribute("Ascending", ascendingString));
            }
        }

        /// <summary>
        /// Chooses one sort field that FieldCouldTriggerLvtWhenOrderedBy calls safe, preferring in
        /// order: the filter's OrderBy field, the first safe GroupBy field, the first safe field of
        /// the first OrderBy, and finally ID ascending. All GroupBy elements are removed whatever
        /// is chosen, and the choice replaces the existing OrderBy entirely.
        /// </summary>
        private static void EnsureSafeOrderByFieldForLvtSituations(
            XDocument queryDoc, ICollection<miveRenField> fields, SPListFilter filter, ViewScope viewScope, bool is365)
        {
            const string DefaultFieldName = "ID";

            var fieldNameToOrderBy = DefaultFieldName;
            bool ascending = true;
            bool existingOrderElement = false;

            // The filter's field is matched by internal or display name; if it is unknown or
            // unsafe, the later steps may still find a field.
            if (string.IsNullOrWhiteSpace(filter.OrderBy) == false &&
                TryGetFieldByInternalOrDisplayName(fields, filter.OrderBy, out var orderByField))
            {
                if (FieldCouldTriggerLvtWhenOrderedBy(orderByField, viewScope, is365) == false)
                {
                    fieldNameToOrderBy = orderByField.InternalName;
                    ascending = filter.SortAscending;
                    existingOrderElement = true;
                }
            }

            if (GetGroupByViewQueryElement(queryDoc.Root) is { } groupBy)
            {
                if (!existingOrderElement &&
                    TryGetExistingSafeField(groupBy.Elements(), fields, viewScope, is365, out var safeFieldName, out var safeFieldAscending))
                {
                    fieldNameToOrderBy = safeFieldName;
                    ascending = safeFieldAscending;
                    existingOrderElement = true;
                }

                // GetGroupByViewQueryElement returns the first remaining GroupBy on each pass, so
                // the loop ends once none are left anywhere in the document.
                while (GetGroupByViewQueryElement(queryDoc.Root) is { } element)
                {
                    element.Remove();
                }
            }

            // The OrderBy is consulted only when neither the filter nor a GroupBy gave a safe
            // field.
            if (!existingOrderElement)
            {
                if (GetOrderByViewQueryElement(queryDoc.Root) is { } orderEl &&
                    TryGetExistingSafeField(orderEl.Elements(), fields, viewScope, is365, out var safeFieldName, out var safeFieldAscending))
                {
                    fieldNameToOrderBy = safeFieldName;
                    ascending = safeFieldAscending;
                }
            }

            // addAsFirst and replaceExistingOrders are both set, so the result is a single-field
            // OrderBy.
            AddOrderByElementToQuery(queryDoc, fieldNameToOrderBy, ascending, true, true);
        }
        /// <summary>
        /// Returns the first element whose field is known and safe, together with its direction. A
        /// missing or blank Ascending reads as TRUE, and the value is upper-cased before
        /// Convert.ToBoolean.
        /// </summary>
        private static bool TryGetExistingSafeField(
            IEnumerable<XElement> elements, ICollection<miveRenField> fields, ViewScope viewScope, bool is365,
            out string safeFieldName, out bool ascending)
        {
            safeFieldName = string.Empty;
            ascending = true;
            foreach (var element in elements)
            {
                if (IsFieldRefElementOrderBySafe(element, fields, viewScope, is365, out var field))
                {
                    var ascending1 = element.Attribute("Ascending");
                    var ascString = ascending1 != null && !string.IsNullOrWhiteSpace(ascending1.Value)
                        ? ascending1.Value.ToUpperInvariant()
                        : @"TRUE";
                    ascending = Convert.ToBoolean(ascString);
                    safeFieldName = field.InternalName;
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Fails when the element has no non-empty Name, when no field in fields matches it by
        /// internal or display name, or when ordering by that field could trigger the threshold.
        /// </summary>
        private static bool IsFieldRefElementOrderBySafe(
            XElement fieldRefElement, IEnumerable<miveRenField> fields, ViewScope viewScope, bool is365,
            out miveRenField field)
        {
            field = null;
            if (!TryGetFieldRefElementFieldName(fieldRefElement, out var fieldName)) return false;
            if (!TryGetFieldByInternalOrDisplayName(fields, fieldName, out field)) return false;
            return FieldCouldTriggerLvtWhenOrderedBy(field, viewScope, is365) == false;
        }

        /// <summary>
        /// Tells whether sorting by the field could run into the list view threshold. Listed value
        /// types are safe only when indexed; a Counter named ID, in any letter case, is always safe
        /// and other counters only when indexed. For other types the names ID and Id are safe, and
        /// file name fields are safe only on 365 in the Default scope; everything else counts as
        /// risky. Example: an unindexed Text field gives true.
        /// </summary>
        private static bool FieldCouldTriggerLvtWhenOrderedBy(miveRenField field, ViewScope viewScope, bool is365)
        {
            switch (field.Type.ToUpperInvariant())
            {
                case "INTEGER":
                case "MODSTAT":
                case "BOOLEAN":
                case "NUMBER":
                case "CHOICE":
                case "CURRENCY":
                case "DATETIME":
                case "TEXT":
                case "GUID":
                    return field.Indexed == false;
                case "COUNTER":
                    if (field.InternalName.Equals("ID", StringComparison.OrdinalIgnoreCase)) return false;
                    return field.Indexed == false;
            }

            // This switch is case-sensitive, unlike the type switch above, and only types not
            // listed there reach it.
            switch (field.InternalName)
            {
                case "ID":
                case "Id":
                    return false;
                case "FileRef":
                case "FileLeafRef":
                case "LinkFilenameNoMenu":
                case "LinkFilename":
                case "BaseName":
                    if (is365) return viewScope != ViewScope.DefaultValue;
                    break;
            }

            return true;
        }

        /// <summary>
        /// Returns the Name of the first FieldRef in the first OrderBy and whether its Ascending
        /// equals True in any case. A missing Ascending reads as false here, whereas
        /// TryGetExistingSafeField reads it as true. Null or empty input, or no OrderBy or
        /// FieldRef, gives an empty name and false.
        /// </summary>
        internal static (string orderDetails, bool isAscending) GetOrderByDetails(string viewQuery)
        {
            var queryDoc = GetViewQueryDocument(viewQuery);
            if (queryDoc == null) return (string.Empty, false);

            var orderByViewQueryElement = GetOrderByViewQueryElement(queryDoc.Root);
            if (orderByViewQueryElement == null) return (string.Empty, false);

            var firstFieldRefEl = GetFirstViewQueryElement(orderByViewQueryElement, "FieldRef");
            if (firstFieldRefEl == null) return (string.Empty, false);

            var ascending =
                TryGetElementAttributeValue(firstFieldRefEl, "Ascending", out var ascString) &&
                ascString.Equals(@"True", StringComparison.OrdinalIgnoreCase);

            return (TryGetFieldRefElementFieldName(firstFieldRefEl, out var fieldName) ? fieldName : string.Empty, ascending);
        }
        internal static XElement GetOrderByViewQueryElement(XElement queryDoc)
        {
            return GetFirstViewQueryElement(queryDoc, "OrderBy");
        }
        internal static XElement GetGroupByViewQueryElement(XElement queryDoc)
        {
            return GetFirstViewQueryElement(queryDoc, "GroupBy");
        }
        /// <summary>
        /// Returns the first element with the name, in document order at any depth below the
        /// container, or null; the OrderBy and GroupBy lookups above therefore also find nested
        /// elements.
        /// </summary>
        private static XElement GetFirstViewQueryElement(XContainer queryDoc, string elementName)
        {
            return queryDoc.Descendants(elementName).Select(c => c).FirstOrDefault();
        }
        /// <summary>
        /// False when the Name attribute is missing or empty, and fieldName is then an empty
        /// string.
        /// </summary>
        internal static bool TryGetFieldRefElementFieldName(XElement fieldRef, out string fieldName)
        {
            return TryGetElementAttributeValue(fieldRef, "Name", out fieldName);
        }
        /// <summary>
        /// Treats a blank attribute name, a null element, a missing attribute and an empty value
        /// alike: it returns false with value set to an empty string, never null.
        /// </summary>
        private static bool TryGetElementAttributeValue(XElement element, string attributeName, out string value)
        {
            if (string.IsNullOrWhiteSpace(attributeName))
            {
                value = string.Empty;
                return false;
            }

            var nameAttrib = element?.Attribute(attributeName);
            if (nameAttrib == null)
            {
                value = string.Empty;
                return false;
            }

            if (string.IsNullOrEmpty(nameAttrib.Value))
            {
                value = string.Empty;
                return false;
            }

            value = nameAttrib.Value;
            return true;
        }

        /// <summary>
        /// Works on the first GroupBy only. With overrideGroupByExpand, which CreateViewQuery sets
        /// when pageSize is 0, Collapse is forced to TRUE. GroupLimit is always set to the filter's
        /// PageSize, replacing any value the view had.
        /// </summary>
        private static void ModifyQueryForGroupViews(XElement viewQryRoot, ItemFilter filter, bool overrideGroupByExpand)
        {
            var groupByEl = GetGroupByViewQueryElement(viewQryRoot);
            if (groupByEl == null) return;

            if (overrideGroupByExpand)
            {
                var collapseAttr = groupByEl.Attribute("Collapse");
                if (collapseAttr != null)
                {
                    collapseAttr.Value = @"TRUE";
                }
                else
                {
                    groupByEl.Add(new XAttribute("Collapse", "TRUE"));
                }
            }

            var groupLimitAttribute = groupByEl.Attribute("GroupLimit");
            if (groupLimitAttribute != null)
            {
                groupLimitAttribute.Value = filter.PageSize.ToString();
            }
            else
            {
                groupByEl.Add(new XAttribute("GroupLimit", filter.PageSize.ToString()));
            }
        }
        /// <summary>
        /// Runs the same five filter steps as AddFiltersToQuery, without the ordering, folder or
        /// grouping changes. Returns true when any Where exists afterwards, including one the query
        /// already had.
        /// </summary>
        internal static bool TryAddNarrowingFiltersToQuery(SPListFilter filter, IList<miveRenField> fields, XElement viewQry)
        {
            AddNavigationTermToQueryXml(filter, fields, viewQry);
            AddColumnFiltersToQueryXml(filter, fields, viewQry);
            AddKeyFiltersToQueryXml(filter, fields, viewQry);
            AddFileTypesFilterToQueryXml(filter, viewQry);
            AddContentTypeFilterToQueryXml(filter, viewQry);
            return viewQry.Descendants(WhereElementName).Any();
        }
        /// <summary>
        /// Order of steps sets the nesting: each step wraps the Where built so far, so later
        /// conditions sit nearer the top of the Where tree. The folder rule runs after ordering,
        /// and the GroupBy handling comes last.
        /// </summary>
        private static void AddFiltersToQuery(SPListFilter filter, IList<miveRenField> fields,
           XElement viewQryRoot, bool overrideGroupByExpand)
        {
            AddNavigationTermToQueryXml(filter, fields, viewQryRoot);
            AddColumnFiltersToQueryXml(filter, fields, viewQryRoot);
            AddKeyFiltersToQueryXml(filter, fields, viewQryRoot);
            AddFileTypesFilterToQueryXml(filter, viewQryRoot);
            AddContentTypeFilterToQueryXml(filter, viewQryRoot);
            AddFilterOrderToQueryXml(filter, fields, viewQryRoot);
            // With folders always shown, an Or is added. If no filter produced a Where, it becomes
            // ContentTypeId beginning with 0x01; otherwise the existing condition is ORed with
            // ContentTypeId beginning with 0x0120, so items with that prefix pass whatever the
            // other filters say.
            if (DMFUtilities.DMFSettings.Current.DisplayFoldersInFileList.Value == ServiceTypes.DisplayFoldersInFileListOption.Always)
            {
                AddFilterValueToQueryXml(
                    viewQry: viewQryRoot,
                    internalName: "ContentTypeId",
                    fieldType: "ContentTypeId",
                    operationType: "Or",
                    columnFilterValues: viewQryRoot.Descendants(WhereElementName).FirstOrDefault() == null ?
                        new List<string> { "0x01" } :
                        new List<string> { "0x0120" }
                );
            }

            // When group-by views are off in settings the GroupBy elements are removed here, so
            // ModifyQueryForGroupViews then finds none and returns.
            if (ViewQueryContainsGroupByElements(viewQryRoot, !DMFUtilities.DMFSettings.Current.EnableGroupByViews.Value))
            {
                ModifyQueryForGroupViews(viewQryRoot, filter, overrideGroupByExpand);
            }
        }

        /// <summary>
        /// Returns without change when there is no term, its field is not among fields, or the term
        /// lookup fails. Otherwise the metadata condition is ANDed with the first child of the
        /// first Where, all Where elements are removed, and a new Where is appended to viewQry.
        /// </summary>
        private static void AddNavigationTermToQueryXml(SPListFilter filter, ICollection<miveRenField> fields, XElement viewQry)
        {
            if (filter.NavigationTerm == null) return;

            if (!TryGetFieldByInternalOrDisplayName(fields, filter.NavigationTerm.FieldName, out var field)) return;

            if (!TryGetMetadataFilter(filter.WebUrl, filter.NavigationTerm, field, out var metadataFilter)) return;

            var whereEl = viewQry.Descendants(WhereElementName).FirstOrDefault();
            if (whereEl == null)
            {
                viewQry.Add(new XElement(WhereElementName, metadataFilter));
            }
            else
            {
                var andEl = new XElement("And");
                andEl.Add(whereEl.Descendants().FirstOrDefault());
                andEl.Add(metadataFilter);
                var newWhereEl = new XElement(WhereElementName, andEl);
                viewQry.Descendants(WhereElementName).Remove();
                viewQry.Add(newWhereEl);
            }
        }
        /// <summary>
        /// Builds the managed metadata condition by reading matching entries from the site's
        /// TaxonomyHiddenList over REST and filtering the field on their lookup ids. It returns
        /// false on a null response or an exception; an empty result still returns true with a
        /// condition on id 0.
        /// </summary>
        private static bool TryGetMetadataFilter(string webUrl, ItemTermFilter itemTermFilter, miveRenField field,
            out XElement metadataFilter)
        {
            var requestId = Guid.NewGuid();
            try
            {
                webUrl = webUrl.TrimEnd('/');
                // Keeps the text from the first [ onward and strips the surrounding brackets.
                // Example: Child [Root:Child] gives Root:Child; text with no [ is used whole.
                var startIndex =
                    itemTermFilter.Term.TermAndPath.IndexOf("[", StringComparison.InvariantCultureIgnoreCase);
                var termPath = itemTermFilter.Term.TermAndPath.Substring(startIndex < 0 ? 0 : startIndex).TrimStart('[').TrimEnd(']');

                // Descendant ids are fetched only when descendants are wanted and the field is not
                // path rendered; a path rendered field matches descendants through the Contains
                // branch further down instead.
                var getDescendents = itemTermFilter.IncludeDescendents && !field.IsPathRendered;
                // The OData filter matches the term's own id, or any entry whose Path contains the
                // term path followed by a colon, within the term's term set. Single quotes in the
                // path are doubled, as OData string literals require.
                var filter = getDescendents ?
                    $"(IdForTerm eq '{itemTermFilter.Term.ID}' or substringof('{termPath.Replace("'", "''")}:',Path)) and (IdForTermSet eq '{itemTermFilter.Term.ParentTermSet.ID}')" :
                    $"IdForTerm eq '{itemTermFilter.Term.ID}'";
                var resource = @"/_api/Site/RootWeb/Lists/GetByTitle('TaxonomyHiddenList')/Items?$select=Id,IdForTerm&$filter=" + filter;

                var taxonomyHiddenListItems = RequestHelper.GetJsonRequestData<ListItems>(
                    webUrl + resource, webUrl, false, requestId);

                if (taxonomyHiddenListItems == null)
                {
                    metadataFilter = null;
                    return false;
                }

                // Null entries and ids of 0 or less are dropped before the ids are used.
                var items = taxonomyHiddenListItems.results?.Where(i => i != null && i.Id > 0).ToList();

                if (!(items?.Any() ?? false))
                {
                    // An empty match still returns a condition, on lookup id 0, so the filter
                    // stays in place instead of being skipped.
                    metadataFilter = CreateZeroTaxonomyFilter(field.InternalName);
                    return true;
                }

                var fieldRef = new XElement("FieldRef");
                fieldRef.Add(new XAttribute("Name", field.InternalName));
                fieldRef.Add(new XAttribute(LookupIdAttributeName, "TRUE"));

                var values = new XElement("Values");
                AddMetadataLookupItemsToValuesXmlElement(items, itemTermFilter.Term.ID.ToString(), getDescendents,
                    ref values);

                var membership = new XElement("In");
                membership.Add(fieldRef);
                membership.Add(values);

                // Outside the case of a path rendered field with descendants, the In condition
                // alone is the result.
                if (!itemTermFilter.IncludeDescendents || !field.IsPathRendered)
                {
                    metadataFilter = membership;
                    return true;
                }

                // Path rendered field with descendants: items whose field text contains the term
                // name and a colon also match, ORed with the lookup ids.
                var tmpFieldRef = new XElement("FieldRef");
                tmpFieldRef.Add(new XAttribute("Name", field.InternalName));
                var tmpValEl = new XElement("Value", itemTermFilter.Term.Name + ":");
                tmpValEl.Add(new XAttribute("Type", "Text"));
                var contains = new XElement("Contains");
                contains.Add(tmpFieldRef);
                contains.Add(tmpValEl);

                var orOp = new XElement("Or");
                orOp.Add(membership);
                orOp.Add(contains);

                metadataFilter = orOp;

                return true;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"There was an Exception retrieving items from the TaxonomyHiddenList. RequestId:{requestId} Exception Message:{ex.Message}");
                metadataFilter = null;
                return false;
            }
        }
        /// <summary>
        /// Builds In on the field's lookup id with the single Integer value 0.
        /// </summary>
        private static XElement CreateZeroTaxonomyFilter(string fieldInternalName)
        {
            var fieldRef = new XElement("FieldRef");
            fieldRef.Add(new XAttribute("Name", fieldInternalName));
            fieldRef.Add(new XAttribute(LookupIdAttributeName, "TRUE"));

            var values = new XElement("Values");
            var val = new XElement("Value", 0);
            val.Add(new XAttribute("Type", "Integer"));
            values.Add(val);

            var membership = new XElement("In");
            membership.Add(fieldRef);
            membership.Add(values);
            return membership;
        }
        /// <summary>
        /// Adds an Integer Value for each item whose IdForTerm equals the root term id, ignoring
        /// case. If none match, nothing is added, not even descendants. With includeDescendents
        /// every other item's id follows.
        /// </summary>
        private static void AddMetadataLookupItemsToValuesXmlElement(IList<ListItem> taxonomyHiddenListItems,
            string idForRootTerm, bool includeDescendents, ref XElement valuesElement)
        {
            var rootTermIds = taxonomyHiddenListItems
                .Where(i => i.TryGetValue("IdForTerm", out string idForTerm) &&
                            idForTerm.Equals(idForRootTerm, StringComparison.OrdinalIgnoreCase))
                .Select(i => i.Id).ToList();

            if (!rootTermIds.Any()) return;

            foreach (var rootTermId in rootTermIds)
            {
                var val = new XElement("Value", rootTermId);
                val.Add(new XAttribute("Type", "Integer"));
                valuesElement.Add(val);
            }

            if (!includeDescendents) return;

            // add the descendent term ids
            foreach (var item in taxonomyHiddenListItems)
            {
                if (rootTermIds.Contains(item.Id)) continue;

                var val = new XElement("Value", item.Id);
                val.Add(new XAttribute("Type", "Integer"));
                valuesElement.Add(val);
            }
        }
        /// <summary>
        /// Applies at most one filter per internal field name: a later column filter on an already
        /// applied field is skipped, while one that failed to apply leaves the field open for the
        /// next. Filters whose field cannot be resolved are skipped, and a null query element or no
        /// column filters adds nothing.
        /// </summary>
        private static void AddColumnFiltersToQueryXml(SPListFilter filter, IList<miveRenField> fields, XElement viewQry)
        {
            if (viewQry == null) return;

            if (filter.ColumnFilters.Count <= 0) return;

            var columnsDone = new List<string>();
            foreach (var columnFilter in filter.ColumnFilters)
            {
                if (!TryGetColumnFilterField(fields, columnFilter.FieldName, out var field)) continue;
                if (columnsDone.Contains(field.InternalName)) continue;

                if (TryAddColumnFilterToQueryXml(viewQry, field, columnFilter))
                    columnsDone.Add(field.InternalName);
            }
        }
        /// <summary>
        /// When the name matches no field but InternalCustomFields knows it, returns a new field
        /// with the internal name from InternalCustomFields and type DmfCustom, which
        /// AddFilterValueToQueryElement handles as text with Contains.
        /// </summary>
        private static bool TryGetColumnFilterField(IList<miveRenField> fields, string fieldName, out miveRenField field)
        {
            if (TryGetFieldByInternalOrDisplayName(fields, fieldName, out field)) return true;

            if (InternalCustomFields.IsFieldCustom(fieldName) == false) return false;

            field = new miveRenField
            {
                InternalName = InternalCustomFields.GetInternalName(fieldName),
                Type = "DmfCustom"
            };

            return true;
        }
        /// <summary>
        /// Calculated fields are filtered by their ResultType when one is set. If no condition
        /// carries a match type, or ColumnFilterMatch does not support the type, the plain Value
        /// goes through the type switch. Otherwise the conditions become one element ANDed into the
        /// Where, and the method returns false when none of them yields an element.
        /// </summary>
        private static bool TryAddColumnFilterToQueryXml(XElement viewQry, miveRenField field,
            ColumnFilter columnFilter)
        {
            var filterFieldType = !string.IsNullOrEmpty(field.Type) &&
                        field.Type.Equals(@"Calculated", StringComparison.OrdinalIgnoreCase) &&
                        !string.IsNullOrWhiteSpace(field.ResultType) ? field.ResultType : field.Type;

            var hasMatchType = columnFilter.Conditions.Any(c => c.MatchType.HasValue);

            if (!hasMatchType || !ColumnFilterMatch.IsSupportedFieldType(filterFieldType))
            {
                AddFilterValueToQueryXml(
                    viewQry,
                    internalName: field.InternalName,
                    fieldType: filterFieldType,
                    columnFilterValues: new List<string> { columnFilter.Value });
                return true;
            }

            var matchFilterElement = GetMatchTypeFilterElement(field.InternalName, filterFieldType, columnFilter.Conditions);
            if (matchFilterElement == null)
            {
                DMFUtilities.Trace.WriteWarning(
                    $"No usable column filter condition for field \"{field.InternalName}\"; the filter is not applied.");
                return false;
            }

            // AddFilterToQueryXml ANDs the element with the existing condition, or makes it the
            // whole Where when there is none.
            AddFilterToQueryXml(viewQry, "And", parent => parent.Add(matchFilterElement));
            return true;
        }

        /// <summary>
        /// Key filters run in list order, each ANDed onto the Where built so far; a null list adds
        /// nothing.
        /// </summary>
        private static void AddKeyFiltersToQueryXml(SPListFilter filter, IEnumerable<miveRenField> fields, XElement viewQry)
        {
            filter.KeyFilters?.ForEach(keyFilter => AddKeyFilterToQueryXml(fields, viewQry, keyFilter));
        }

        /// <summary>
        /// GetKeyFilterFieldAndValues resolves the field and values; a null field or no values adds
        /// nothing, and Calculated fields use their ResultType as column filters do.
        /// </summary>
        private static void AddKeyFilterToQueryXml(IEnumerable<miveRenField> fields, XContainer viewQry,
            KeyFilterControlDefinition keyFilter)
        {
            if (keyFilter == null) return;

            var (field, columnFilterValues) = keyFilter.GetKeyFilterFieldAndValues(fields);
            if (field == null || !columnFilterValues.Any()) return;

            var filterFieldType = !string.IsNullOrEmpty(field.Type) &&
                                  field.Type.Equals(@"Calculated", StringComparison.OrdinalIgnoreCase) &&
                                  !string.IsNullOrWhiteSpace(field.ResultType)
                ? field.ResultType
                : field.Type;

            AddFilterValueToQueryXml(viewQry, field.InternalName, filterFieldType, columnFilterValues);
        }
        /// <summary>
        /// A single file type gives Eq on File_x0020_Type; several are combined through
        /// XmlUtilityHelper.OrElements, starting from null. With an existing Where the result is
        /// ANDed with its first child and the Where replaced, the new one appended to viewQry. The
        /// Text value is compared as given.
        /// </summary>
        private static void AddFileTypesFilterToQueryXml(SPListFilter filter, XContainer viewQry)
        {
            if (filter.FileTypes == null || filter.FileTypes.Count <= 0) return;

            var existingWhere = viewQry.Descendants(WhereElementName).FirstOrDefault();
            if (existingWhere != null)
            {
                var andEl = new XElement("And");
                andEl.Add(existingWhere.Descendants().FirstOrDefault());
                if (filter.FileTypes.Count > 1)
                {
                    XElement nextVal = null;
                    foreach (var fileType in filter.FileTypes)
                    {
                        var tmp = new XElement(
                            "Eq",
                            new XElement("FieldRef", new XAttribute("Name", "File_x0020_Type")),
                            new XElement("Value", new XAttribute("Type", "Text"), fileType));
                        nextVal = XmlUtilityHelper.OrElements(nextVal, tmp);
                    }
                    andEl.Add(nextVal);
                }
                else
                {
                    andEl.Add(
                        new XElement(
                            "Eq",
                            new XElement("FieldRef", new XAttribute("Name", "File_x0020_Type")),
                            new XElement("Value", new XAttribute("Type", "Text"), filter.FileTypes[0])));
                }
                var newWhereEl = new XElement(WhereElementName, andEl);
                viewQry.Descendants(WhereElementName).Remove();
                viewQry.Add(newWhereEl);
                return;
            }

            viewQry.Descendants(WhereElementName).Remove();
            if (filter.FileTypes.Count > 1)
            {
                var tmpWhere = new XElement(WhereElementName);
                XElement nextVal = null;
                foreach (var fileType in filter.FileTypes)
                {
                    var tmp = new XElement(
                        "Eq",
                        new XElement("FieldRef", new XAttribute("Name", "File_x0020_Type")),
                        new XElement("Value", new XAttribute("Type", "Text"), fileType));
                    nextVal = XmlUtilityHelper.OrElements(nextVal, tmp);
                }
                tmpWhere.Add(nextVal);
                viewQry.Add(tmpWhere);
            }
            else
            {
                viewQry.Add(
                    new XElement(WhereElementName, new XElement("Eq",
                        new XElement("FieldRef", new XAttribute("Name", "File_x0020_Type")),
                        new XElement("Value", new XAttribute("Type", "Text"), filter.FileTypes[0])
                    ))
                );
            }
        }
        /// <summary>
        /// Adds Eq on ContentType with a Computed value equal to the content type name, ANDed with
        /// the existing condition in the same way as the file type filter; an empty name adds
        /// nothing.
        /// </summary>
        private static void AddContentTypeFilterToQueryXml(SPListFilter filter, XContainer viewQry)
        {
            if (string.IsNullOrEmpty(filter.ContentTypeName)) return;

            var whereElements = viewQry.Descendants(WhereElementName);

            if (whereElements != null)
            {
                var existingWhere = whereElements.FirstOrDefault();

                if (existingWhere != null)
                {
                    var andEl = new XElement("And");
                    andEl.Add(existingWhere.Descendants().FirstOrDefault());

                    andEl.Add(
                        new XElement("Eq",
                            new XElement("FieldRef", new XAttribute("Name", "ContentType")),
                            new XElement("Value",
                                new XAttribute("Type", ComputedValueType), filter.ContentTypeName)));

                    var newWhereEl = new XElement(WhereElementName, andEl);
                    viewQry.Descendants(WhereElementName).Remove();
                    viewQry.Add(newWhereEl);
                    return;
                }
            }
            viewQry.Descendants(WhereElementName).Remove();

            viewQry.Add(
                new XElement(WhereElementName, new XElement("Eq",
                    new XElement("FieldRef", new XAttribute("Name", "ContentType")),
                    new XElement("Value",
                        new XAttribute("Type", ComputedValueType), filter.ContentTypeName))));
        }
        /// <summary>
        /// Resolves the sort field as TryGetColumnFilterField does, falling back to a custom field.
        /// The first OrderBy anywhere in the query loses all its descendants and gets the single
        /// new FieldRef, so secondary sort fields are dropped; without one, a new OrderBy is
        /// appended. An unknown name that is not custom leaves ordering unchanged.
        /// </summary>
        private static void AddFilterOrderToQueryXml(SPListFilter filter, IEnumerable<miveRenField> fields, XContainer viewQry)
        {
            if (string.IsNullOrWhiteSpace(filter.OrderBy)) return;

            if (!TryGetFieldByInternalOrDisplayName(fields, filter.OrderBy, out var field))
            {
                if (InternalCustomFields.IsFieldCustom(filter.OrderBy) == false) return;

                field = new miveRenField
                {
                    InternalName = InternalCustomFields.GetInternalName(filter.OrderBy),
                    Type = "DmfCustom"
                };
            }

            var asc = filter.SortAscending ? @"TRUE" : @"FALSE";

            var fieldRefEl = new XElement("FieldRef",
                new XAttribute("Name", field.InternalName),
                new XAttribute("Ascending", asc));

            var existingOrderBy = viewQry.Descendants("OrderBy").FirstOrDefault();
            if (existingOrderBy != null)
            {
                existingOrderBy.Descendants().Remove();
                existingOrderBy.Add(fieldRefEl);
                return;
            }

            var orderByEl = new XElement("OrderBy");
            orderByEl.Add(fieldRefEl);
            viewQry.Add(orderByEl);
        }

        /// <summary>
        /// Compares internal and display names exactly, case included, and takes the first field
        /// that matches either, so fields listed earlier win.
        /// </summary>
        private static miveRenField GetFieldByInternalOrDisplayName(IEnumerable<miveRenField> fields, string keyFilterInternalName)
        {
            var fieldToFind = fields.Where(f => f.InternalName == keyFilterInternalName || f.DisplayName == keyFilterInternalName).FirstOrDefault();
            if (fieldToFind == null) return null;
            return fieldToFind;
        }
        private static bool TryGetFieldByInternalOrDisplayName(IEnumerable<miveRenField> fields,
            string keyFilterInternalName, out miveRenField field)
        {
            field = null;
            var fieldToFind = GetFieldByInternalOrDisplayName(fields, keyFilterInternalName);
            if (fieldToFind == null) return false;

            field = fieldToFind;
            return true;
        }

        /// <summary>
        /// Single-value form that ANDs the condition with any existing one.
        /// </summary>
        private static void AddFilterValueToQueryXml(
            XContainer viewQry,
            string internalName,
            string fieldType,
            string columnFilterValue)
        {
            AddFilterValueToQueryXml(viewQry, internalName, fieldType, "And", new List<string> { columnFilterValue });
        }

        private static void AddFilterValueToQueryXml(
            XContainer viewQry,
            string internalName,
            string fieldType,
            IList<string> columnFilterValues)
        {
            AddFilterValueToQueryXml(viewQry, internalName, fieldType, "And", columnFilterValues);
        }

        /// <summary>
        /// The operationType element, And or Or, joins the new condition to the existing one; it is
        /// used only when a Where already exists.
        /// </summary>
        private static void AddFilterValueToQueryXml(
            XContainer viewQry,
            string internalName,
            string fieldType,
            string operationType,
            IList<string> columnFilterValues)
        {
            AddFilterToQueryXml(viewQry, operationType, parent => AddFilterValueToQueryElement(parent, internalName, fieldType, columnFilterValues));
        }

        /// <summary>
        /// Takes the first child of the first Where as the existing condition, removes every Where,
        /// and appends a new Where holding operationType(existing, new) at the end of viewQry.
        /// Without a Where, the new Where receives the condition directly. Example: Where(Eq A)
        /// plus B with And becomes Where(And(Eq A, B)).
        /// </summary>
        private static void AddFilterToQueryXml(XContainer viewQry, string operationType, Action<XElement> addFilter)
        {
            XElement filterQryEl;
            var addNewWhereEl = false;
            var existingWhere = viewQry.Descendants(WhereElementName).FirstOrDefault();
            if (existingWhere != null)
            {
                filterQryEl = new XElement(operationType);
                // In document order the first descendant of Where is its first child element,
                // which holds the whole existing condition when Where has one child.
                filterQryEl.Add(existingWhere.Descendants().FirstOrDefault());
                viewQry.Descendants(WhereElementName).Remove();
                addNewWhereEl = true;
            }
            else
            {
                filterQryEl = new XElement(WhereElementName);
            }

            addFilter(filterQryEl);

            if (addNewWhereEl)
            {
                var newWhereEl = new XElement(WhereElementName, filterQryEl);
                viewQry.Add(newWhereEl);
            }
            else
            {
                viewQry.Add(filterQryEl);
            }
        }

        /// <summary>
        /// Picks the comparison by field type, ignoring case. Boolean, DateTime, Computed, Number,
        /// Currency and unlisted types use only the first value, while ContentTypeId, user,
        /// taxonomy, LeafRef, Integer and lookup types use all values ORed. Unlisted types,
        /// DmfCustom among them, become Contains on a Text value. ContentTypeId ignores
        /// internalName and always targets the ContentTypeId field with BeginsWith.
        /// </summary>
        private static void AddFilterValueToQueryElement(XElement parentElement, string internalName, string fieldType, IList<string> columnFilterValues)
        {
            string firstColumnFilterValue = columnFilterValues.First();

            switch (fieldType.ToUpperInvariant())
            {
                case "BOOLEAN":
                    AddBooleanFilterValuesToQueryElement(parentElement, internalName, firstColumnFilterValue);
                    break;

                case "CONTENTTYPEID":
                    AddMultipleFilterValuesToQueryElement(parentElement, "ContentTypeId", "Text", "Or", "BeginsWith", columnFilterValues);
                    break;

                case "DATETIME":
                    AddDateTimeFilterValuesToQueryElement(parentElement, internalName, firstColumnFilterValue);
                    break;

                case "COMPUTED":
                    AddComputedFilterValuesToQueryElement(parentElement, internalName, firstColumnFilterValue);
                    break;

                case "USER":
                case "USERMULTI":
                    AddMultipleFilterValuesToQueryElement(parentElement, internalName, "User", "Or", "Contains", columnFilterValues);
                    break;

                case "TAXONOMYMULTI":
                case "TAXONOMY":
                case "TAXONOMYFIELDTYPE":
                case "TAXONOMYFIELDTYPEMULTI":
                    AddMultipleFilterValuesToQueryElement(parentElement, internalName, "Text", "Or", "Contains", columnFilterValues);
                    break;

                case "CURRENCY":
                case "NUMBER":
                    parentElement.Add(GetNewFilterElement(internalName, "Number", firstColumnFilterValue, "Eq"));
                    break;

                case "LEAFREF":
                    AddMultipleFilterValuesToQueryElement(parentElement, internalName, "Text", "Or", "Eq", columnFilterValues);
                    break;

                case "INTEGER":
                    AddMultipleFilterValuesToQueryElement(parentElement, internalName, "Integer", "Or", "Eq", columnFilterValues);
                    break;

                case "LOOKUP":
                case "LOOKUPMULTI":
                    AddLookupFilterValuesToQueryElement(parentElement, internalName, columnFilterValues);
                    break;

                default:
                    parentElement.Add(GetNewFilterElement(internalName, "Text", firstColumnFilterValue, "Contains"));
                    break;
            }
        }

        /// <summary>
        /// A blank value yields And(Neq 1, Neq 0) on the Boolean field; otherwise Eq with the value
        /// as given.
        /// </summary>
        private static void AddBooleanFilterValuesToQueryElement(XElement parentElement, string internalName, string columnFilterValue)
        {
            if (string.IsNullOrWhiteSpace(columnFilterValue))
            {
                AddMultipleFilterValuesToQueryElement(parentElement, internalName, "Boolean", "And", "Neq", new List<string> { "1", "0" });
            }
            else
            {
                parentElement.Add(GetNewFilterElement(internalName, "Boolean", columnFilterValue, "Eq"));
            }
        }

        /// <summary>
        /// An empty value gives IsNull. A value that parses neither as a round-trip ISO 8601 string
        /// nor as a group-by date string adds nothing. A parsed value is written as year-month-day,
        /// a literal T, the time and a literal Z, without conversion to UTC; values before
        /// DateTimeUtility.MinDateTime become Lt MinDateTime.
        /// </summary>
        private static void AddDateTimeFilterValuesToQueryElement(XElement parentElement, string internalName, string columnFilterValue)
        {
            if (string.IsNullOrEmpty(columnFilterValue))
            {
                parentElement.Add(GetNewFilterElement(internalName, DateTimeValueType, string.Empty, "Eq"));
            }
            else
            {
                DateTime dateTimeValue;
                if (!DateTimeUtility.TryParseRoundtripISO8601String(columnFilterValue, out dateTimeValue) && !DateTimeUtility.TryParseGroupByDateTimeString(columnFilterValue, out dateTimeValue))
                {
                    return;
                }

                string fieldValue = dateTimeValue.ToString("yyyy-MM-ddTHH:mm:ssZ");
                string matchOperator = "Eq";

                if (dateTimeValue < DateTimeUtility.MinDateTime)
                {
                    fieldValue = DateTimeUtility.MinDateTime.ToString("yyyy-MM-ddTHH:mm:ssZ");
                    matchOperator = "Lt";
                }

                parentElement.Add(GetNewFilterElement(internalName, DateTimeValueType, fieldValue, matchOperator));
            }
        }

        /// <summary>
        /// Eq only when the field is ContentType, in any case, and the value is non-empty;
        /// otherwise Contains. An empty value ends up as IsNull through GetNewFilterElement.
        /// </summary>
        private static void AddComputedFilterValuesToQueryElement(XElement parentElement, string internalName, string columnFilterValue)
        {
            var matchType = string.IsNullOrEmpty(columnFilterValue) || !internalName.Equals(@"ContentType", StringComparison.OrdinalIgnoreCase) ? "Contains" : "Eq";
            parentElement.Add(GetNewFilterElement(internalName, ComputedValueType, columnFilterValue, matchType));
        }

        /// <summary>
        /// Only the first value is parsed for ids. If it gives none, every value is matched as text
        /// with Contains, ORed; otherwise the result is an In on the parsed lookup ids.
        /// </summary>
        private static void AddLookupFilterValuesToQueryElement(XElement parentElement, string internalName, IList<string> columnFilterValues)
        {
            var lookupIds = LookupUtility.ParseDelimitedLookupValue(columnFilterValues.FirstOrDefault() ?? string.Empty);
            if (lookupIds.Count == 0)
            {
                AddMultipleFilterValuesToQueryElement(parentElement, internalName, "Text", "Or", "Contains", columnFilterValues);
                return;
            }

            parentElement.Add(GetLookupIdFilterElement(internalName, lookupIds.Keys));
        }

        /// <summary>
        /// Builds In with LookupId set to TRUE and one Integer Value per id, formatted with the
        /// invariant culture.
        /// </summary>
        private static XElement GetLookupIdFilterElement(string internalName, IEnumerable<int> lookupIds)
        {
            var fieldRef = new XElement("FieldRef",
                new XAttribute("Name", internalName),
                new XAttribute(LookupIdAttributeName, "TRUE"));

            var values = new XElement("Values",
                lookupIds.Select(id => new XElement("Value",
                    new XAttribute("Type", "Integer"),
                    id.ToString(System.Globalization.CultureInfo.InvariantCulture))));

            return new XElement("In", fieldRef, values);
        }

        /// <summary>
        /// Walks the conditions in order. For lookup fields, a condition whose value parses to ids
        /// becomes an And of Neq per id when NotEqual; otherwise its ids join one shared In,
        /// appended after all other conditions with duplicates removed. Other conditions go through
        /// GetConditionFilterElement, and any that return null are dropped. All pieces fold left
        /// with Or, so a, b, c give Or(Or(a, b), c); null when nothing remains.
        /// </summary>
        private static XElement GetMatchTypeFilterElement(string internalName, string fieldType,
            IList<ColumnFilterCondition> conditions)
        {
            var upperFieldType = fieldType.ToUpperInvariant();
            var isLookup = upperFieldType == @"LOOKUP" || upperFieldType == @"LOOKUPMULTI";
            var valueType = GetMatchTypeValueType(upperFieldType);

            var lookupIds = new List<int>();
            var conditionElements = new List<XElement>();

            foreach (var condition in conditions)
            {
                var negated = condition.MatchType == ColumnFilterMatchType.NotEqual;

                if (isLookup)
                {
                    var ids = LookupUtility.ParseDelimitedLookupValue(condition.Value);
                    if (ids != null && ids.Count > 0)
                    {
                        if (negated)
                        {
                            conditionElements.Add(ids.Keys
                                .Select(id => GetLookupIdNotEqualElement(internalName, id))
                                .Aggregate((left, right) => new XElement("And", left, right)));
                        }
                        else
                        {
                            lookupIds.AddRange(ids.Keys);
                        }
                        continue;
                    }
                }

                var element = GetConditionFilterElement(internalName, valueType, condition, negated);
                if (element != null)
                {
                    conditionElements.Add(element);
                }
            }

            if (lookupIds.Count > 0)
            {
                conditionElements.Add(GetLookupIdFilterElement(internalName, lookupIds.Distinct()));
            }

            return conditionElements.Count == 0
                ? null
                : conditionElements.Aggregate((left, right) => new XElement("Or", left, right));
        }

        /// <summary>
        /// Unlisted types, taxonomy and lookup types among them, compare as Text.
        /// </summary>
        private static string GetMatchTypeValueType(string upperFieldType)
        {
            switch (upperFieldType)
            {
                case @"USER":
                case @"USERMULTI":
                    return "User";
                case @"COMPUTED":
                    return ComputedValueType;
                case @"DATETIME":
                    return DateTimeValueType;
                case @"CURRENCY":
                case @"NUMBER":
                    return "Number";
                case @"INTEGER":
                    return "Integer";
                case @"BOOLEAN":
                    return "Boolean";
                default:
                    return "Text";
            }
        }

        /// <summary>
        /// A NotEqual condition with no value asks for the field to be set, hence IsNotNull. A
        /// DateTime value that cannot be parsed drops the condition with null. Otherwise
        /// ColumnFilterMatch maps the match type to the CAML element name, and an empty value still
        /// becomes IsNull in GetNewFilterElement.
        /// </summary>
        private static XElement GetConditionFilterElement(string internalName, string valueType,
            ColumnFilterCondition condition, bool negated)
        {
            if (negated && string.IsNullOrEmpty(condition.Value))
            {
                return new XElement("IsNotNull", new XElement("FieldRef", new XAttribute("Name", internalName)));
            }

            var value = condition.Value;
            if (valueType == DateTimeValueType && !string.IsNullOrEmpty(value) &&
                !TryFormatDateTimeFilterValue(value, out value))
            {
                return null;
            }

            var camlOperator = ColumnFilterMatch.GetCamlOperator(condition.MatchType.GetValueOrDefault());
            return GetNewFilterElement(internalName, valueType, value, camlOperator);
        }

        /// <summary>
        /// Same two parse attempts and output format as AddDateTimeFilterValuesToQueryElement,
        /// without the minimum date clamp.
        /// </summary>
        private static bool TryFormatDateTimeFilterValue(string value, out string dateTimeValue)
        {
            DateTime dateTimeFilterValue;
            if (!DateTimeUtility.TryParseRoundtripISO8601String(value, out dateTimeFilterValue) &&
                !DateTimeUtility.TryParseGroupByDateTimeString(value, out dateTimeFilterValue))
            {
                dateTimeValue = string.Empty;
                return false;
            }

            dateTimeValue = dateTimeFilterValue.ToString("yyyy-MM-ddTHH:mm:ssZ");
            return true;
        }

        private static XElement GetLookupIdNotEqualElement(string internalName, int lookupId)
        {
            return new XElement("Neq",
                new XElement("FieldRef",
                    new XAttribute("Name", internalName),
                    new XAttribute(LookupIdAttributeName, "TRUE")),
                new XElement("Value",
                    new XAttribute("Type", "Integer"),
                    lookupId.ToString(System.Globalization.CultureInfo.InvariantCulture)));
        }

        /// <summary>
        /// Builds the joined condition as text: n minus one opening joiners, then the first item,
        /// then each later item followed by a closing joiner, nesting to the left. Example: a, b, c
        /// with Or and Eq give
        /// &lt;Or&gt;&lt;Or&gt;&lt;Eq&gt;a&lt;/Eq&gt;&lt;Eq&gt;b&lt;/Eq&gt;&lt;/Or&gt;&lt;Eq&gt;c&lt;/Eq&gt;&lt;/Or&gt;,
        /// FieldRefs left out. Empty values become IsNull. Values are escaped with
        /// SecurityElement.Escape, but the field name is not. One value skips the string building;
        /// none adds nothing.
        /// </summary>
        private static void AddMultipleFilterValuesToQueryElement(XElement parentElement, string internalName, string fieldType, string joinerType, string compareType, IList<string> columnFilterValues)
        {
            if (!columnFilterValues.Any()) return;

            if (columnFilterValues.Count == 1)
            {
                parentElement.Add(GetNewFilterElement(internalName, fieldType, columnFilterValues.First(), compareType));
            }
            else
            {
                var sb = new StringBuilder();
                int i = 1;
                foreach (var _ in columnFilterValues)
                {
                    if (i != 1)
                        sb.Append("<" + joinerType + ">");
                    i++;
                }

                i = 1;
                foreach (var columnFilterValue in columnFilterValues)
                {
                    string itemValue = string.IsNullOrEmpty(columnFilterValue) ?
                                       "<IsNull><FieldRef Name='" + internalName + "'/></IsNull>" :
                                       "<" + compareType + "><FieldRef Name='" + internalName + "'/><Value Type='" +
                                       fieldType + "'>" + SecurityElement.Escape(columnFilterValue) + "</Value></" + compareType + ">";
                    string val = i == 1 ? itemValue : itemValue + "</" + joinerType + ">";
                    sb.Append(val);
                    i++;
                }

                // The text goes through XmlUtilityHelper.NewElement, and its OuterXml is parsed
                // back into an XElement to join the LINQ to XML tree.
                var orDocEl = XmlUtilityHelper.NewElement(sb.ToString());
                parentElement.Add(XElement.Parse(orDocEl.OuterXml));
            }
        }

        /// <summary>
        /// A null or empty value becomes IsNull on the field, ignoring compareType and fieldType;
        /// otherwise compareType wraps the FieldRef and a typed Value.
        /// </summary>
        private static XElement GetNewFilterElement(string internalName, string fieldType, string value, string compareType)
        {
            if (string.IsNullOrEmpty(value))
            {
                return new XElement("IsNull", new XElement("FieldRef", new XAttribute("Name", internalName)));
            }
            return new XElement(
                compareType,
                new XElement("FieldRef", new XAttribute("Name", internalName)),
                new XElement("Value", new XAttribute("Type", fieldType), value)
                );
        }

        /// <summary>
        /// Null or empty text gives an empty list without parsing.
        /// </summary>
        internal static List<string> GetOrderByFieldNames(string viewQuery)
        {
            var fieldNames = new List<string>();
            if (string.IsNullOrEmpty(viewQuery)) return fieldNames;

            var queryDoc = GetViewQueryDocument(viewQuery);
            if (queryDoc == null) return fieldNames;
            return GetOrderByFieldNames(queryDoc);
        }
        /// <summary>
        /// Collects the Name values of the first OrderBy's direct FieldRef children in order,
        /// skipping missing or empty names and repeats. The Where predicate runs lazily as the loop
        /// pulls each element, so it sees names added earlier in the same loop. Example: A, B, A
        /// gives A, B.
        /// </summary>
        internal static List<string> GetOrderByFieldNames(XDocument queryDoc)
        {
            var fieldNames = new List<string>();

            var orderByViewQueryElement = GetOrderByViewQueryElement(queryDoc.Root);
            if (orderByViewQueryElement == null)
            {
                return fieldNames;
            }

            foreach (var fieldRefEl in orderByViewQueryElement.Elements("FieldRef").Where(fieldRef =>
                TryGetFieldRefElementFieldName(fieldRef, out var fieldName) &&
                fieldNames.Contains(fieldName) == false))
            {
                fieldNames.Add(fieldRefEl.Attribute("Name").Value);
            }

            return fieldNames;
        }

        /// <summary>
        /// Builds a paged view of items directly under one folder whose FileLeafRef equals any of
        /// the names, returning only FileLeafRef, ordered by ID, with ListViewThreshold as the row
        /// limit. The first filter makes Where(Eq FileDirRef), and the second ANDs on the names
        /// ORed with Eq. RowLimit is placed before Query here.
        /// </summary>
        internal static string GetViewXmlForSubFoldersFiltered(string parentFolderServerRelativeUrl, IList<string> names)
        {
            var rowLimit = $"<RowLimit Paged=\"TRUE\">{ListViewThreshold}</RowLimit>";
            var viewFields = GetViewFields(new List<string> { "FileLeafRef" });

            var queryDoc = GetViewQueryDocument("<Query><OrderBy><FieldRef Name=\"ID\" /></OrderBy></Query>");
            AddFilterValueToQueryXml(queryDoc.Root, "FileDirRef", "LeafRef", "And",
                new[] { parentFolderServerRelativeUrl });
            AddFilterValueToQueryXml(queryDoc.Root, "FileLeafRef", "LeafRef", "And", names);
            var queryDocStr = queryDoc.ToString(SaveOptions.DisableFormatting);

            return $@"<View Scope=""Default""><ViewFields>{viewFields}</ViewFields>{rowLimit}{queryDocStr}</View>";
        }
        /// <summary>
        /// A non-empty filter list selects the variant that also requires FileLeafRef to contain
        /// one of the filters.
        /// </summary>
        internal static string GetViewXmlForFolders(int rowLimit, IList<string> filters)
        {
            if (filters.Any()) return GetViewXmlForFoldersFiltered(rowLimit, filters);
            return GetViewXmlForFoldersNotFiltered(rowLimit);
        }
        /// <summary>
        /// Same choice, limited to IDs from fromId to toId inclusive through Geq and Leq.
        /// </summary>
        internal static string GetViewXmlForFolders(int fromId, int toId, int rowLimit, IList<string> filters)
        {
            if (filters.Any()) return GetViewXmlForFoldersFiltered(fromId, toId, rowLimit, filters);
            return GetViewXmlForFoldersNotFiltered(fromId, toId, rowLimit);
        }
        /// <summary>
        /// Nests the Contains conditions to the right: every filter but the last opens an Or, and
        /// all the closings go at the end. Example: a, b, c give &lt;Or&gt;A&lt;Or&gt;B
        /// C&lt;/Or&gt;&lt;/Or&gt;, that is Or(A, Or(B, C)). One filter gives just its Contains,
        /// and none gives an empty string.
        /// </summary>
        private static string CreateFileLeafRefXmlFilterElements(IList<string> filters)
        {
            var filtersSb = new StringBuilder();
            var filterClosings = new StringBuilder();
            var filterCount = filters.Count;
            var beforeLastIndex = filterCount - 1;

            for (var i = 0; i < filterCount; i++)
            {
                var filterEl = FileLeafRefXmlFilterElement(filters[i]);
                if (i < beforeLastIndex)
                {
                    filtersSb.Append(@"<Or>");
                    filterClosings.Append(@"</Or>");
                }
                filtersSb.Append(filterEl);
            }

            return $@"{filtersSb}{filterClosings}";
        }
        /// <summary>
        /// Contains on FileLeafRef with the text escaped by SecurityElement.Escape, so a partial
        /// name matches.
        /// </summary>
        private static string FileLeafRefXmlFilterElement(string filter)
        {
            return @"<Contains>" +
                @"<FieldRef Name='FileLeafRef' />" +
                @"<Value Type='Text'>" + SecurityElement.Escape(filter) + @"</Value>" +
                @"</Contains>";
        }
        /// <summary>
        /// Fixed view: FSObjType equal to 1, FileLeafRef containing one of the filters, and ID
        /// between fromId and toId inclusive, ordered by ID ascending and paged by rowLimit. There
        /// is no ContentTypeId test here, unlike the variants without an ID range.
        /// </summary>
        private static string GetViewXmlForFoldersFiltered(int fromId, int toId, int rowLimit, IList<string> filters)
        {
            var nameCheckEls = CreateFileLeafRefXmlFilterElements(filters);
            return
                $@"<View>" +
                    $@"<RowLimit Paged=""TRUE"">{rowLimit}</RowLimit>" +
                    $@"<Query>" +
                        $@"<OrderBy>" +
                            $@"<FieldRef Name=""ID"" Ascending=""TRUE"" />" +
                        $@"</OrderBy>" +
                        $@"<Where>" +
                            $@"<And>" +
                                $@"<Eq>" +
                                    $@"<FieldRef Name=""FSObjType"" />" +
                                    $@"<Value Type=""Integer"">1</Value>" +
                                $@"</Eq>" +
                                $@"<And>" +
                                    $@"{nameCheckEls}" +
                                    $@"<And>" +
                                        $@"<Geq>" +
                                            $@"<FieldRef Name=""ID"" />" +
                                            $@"<Value Type=""Number"" >{fromId}</Value>" +
                                        $@"</Geq>" +
                                        $@"<Leq>" +
                                            $@"<FieldRef Name=""ID"" />" +
                                            $@"<Value Type=""Number"" >{toId}</Value>" +
                                        $@"</Leq>" +
                                    $@"</And>" +
                                $@"</And>" +
                            $@"</And>" +
                        $@"</Where>" +
                    $@"</Query>" +
                $@"</View>";
        }
        /// <summary>
        /// Requires ContentTypeId beginning with 0x0120 as a Computed value, FSObjType equal to 1
        /// and a FileLeafRef match, ordered by ID ascending.
        /// </summary>
        private static string GetViewXmlForFoldersFiltered(int rowLimit, IList<string> filters)
        {
            var nameCheckEls = CreateFileLeafRefXmlFilterElements(filters);
            return
                $@"<View>" +
                    $@"<RowLimit Paged=""TRUE"">{rowLimit}</RowLimit>" +
                    $@"<Query>" +
                        $@"<OrderBy>" +
                            $@"<FieldRef Name=""ID"" Ascending=""TRUE"" />" +
                        $@"</OrderBy>" +
                        $@"<Where>" +
                            $@"<And>" +
                                $@"<BeginsWith>" +
                                    $@"<FieldRef Name=""ContentTypeId"" />" +
                                    $@"<Value Type=""Computed"">0x0120</Value>" +
                                $@"</BeginsWith>" +
                                $@"<And>" +
                                    $@"<Eq>" +
                                        $@"<FieldRef Name=""FSObjType"" />" +
                                        $@"<Value Type=""Integer"">1</Value>" +
                                    $@"</Eq>" +
                                    $@"{nameCheckEls}" +
                                $@"</And>" +
                            $@"</And>" +
                        $@"</Where>" +
                    $@"</Query>" +
                $@"</View>";
        }
        /// <summary>
        /// Same as the filtered form without the name test: ContentTypeId prefix 0x0120 and
        /// FSObjType equal to 1.
        /// </summary>
        private static string GetViewXmlForFoldersNotFiltered(int rowLimit)
        {
            return
                $@"<View>" +
                    $@"<RowLimit Paged=""TRUE"">{rowLimit}</RowLimit>" +
                    $@"<Query>" +
                        $@"<OrderBy>" +
                            $@"<FieldRef Name=""ID"" Ascending=""TRUE"" />" +
                        $@"</OrderBy>" +
                        $@"<Where>" +
                            $@"<And>" +
                                $@"<BeginsWith>" +
                                    $@"<FieldRef Name=""ContentTypeId"" />" +
                                    $@"<Value Type=""Computed"">0x0120</Value>" +
                                $@"</BeginsWith>" +
                                $@"<Eq>" +
                                    $@"<FieldRef Name=""FSObjType"" />" +
                                    $@"<Value Type=""Integer"">1</Value>" +
                                $@"</Eq>" +
                            $@"</And>" +
                        $@"</Where>" +
                    $@"</Query>" +
                $@"</View>";
        }
        /// <summary>
        /// FSObjType equal to 1 within the inclusive ID range, without a ContentTypeId test.
        /// </summary>
        private static string GetViewXmlForFoldersNotFiltered(int fromId, int toId, int rowLimit)
        {
            return
                $@"<View>" +
                        $@"<RowLimit Paged=""TRUE"">{rowLimit}</RowLimit>" +
                        $@"<Query>" +
                            $@"<OrderBy>" +
                                $@"<FieldRef Name=""ID"" Ascending=""TRUE"" />" +
                            $@"</OrderBy>" +
                            $@"<Where>" +
                                $@"<And>" +
                                    $@"<Eq>" +
                                        $@"<FieldRef Name=""FSObjType"" />" +
                                        $@"<Value Type=""Integer"">1</Value>" +
                                    $@"</Eq>" +
                                    $@"<And>" +
                                        $@"<Geq>" +
                                            $@"<FieldRef Name=""ID""/>" +
                                            $@"<Value Type=""Number"" >{fromId}</Value>" +
                                        $@"</Geq>" +
                                        $@"<Leq>" +
                                            $@"<FieldRef Name=""ID""/>" +
                                            $@"<Value Type=""Number"" >{toId}</Value>" +
                                        $@"</Leq>" +
                                    $@"</And>" +
                                $@"</And>" +
                            $@"</Where>" +
                        $@"</Query>" +
                    $@"</View>";
        }
        /// <summary>
        /// True when any element of that name, at any depth, has the attribute with a value equal
        /// under the current culture, ignoring case.
        /// </summary>
        internal static bool ElementContainsAttribute(XDocument queryDoc, string elementName, string attributeKey,
            string attributeValue)
        {
            var element = queryDoc.Descendants(elementName)
                .Where(el =>
                {
                    var att = el.Attribute(attributeKey);
                    return att != null && att.Value.Equals(attributeValue, StringComparison.CurrentCultureIgnoreCase);
                }).FirstOrDefault();
            return element != null;
        }
    }
}
