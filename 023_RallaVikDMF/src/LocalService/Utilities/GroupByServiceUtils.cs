/*
 * Builds the paged group headers for a grouped list view and later swaps a group's placeholder for
 * its real items. The view query XML gives the GroupBy field names, and the list's field set is
 * refreshed if any of them is missing. Render list data is then fetched once per list, view,
 * filter, location and search text, and is cached unless key filters apply. Each row's group
 * values become first-level and, for two-level views, second-level GroupByItem entries in one
 * GroupByInfo object. One page of first-level groups and their children is chosen from those
 * entries, and the item collection is cleared and refilled with one placeholder item per displayed
 * group. When a group is expanded, InsertGroupByItems replaces that placeholder with the fetched
 * items, while the query-string and column-filter helpers build the request for one group.
 */
using UrlUtility = DMFUtilities.UrlUtility;
#region Using Directives

using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.ServiceTypes.Rest.Rldas;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.WebServices.Core;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.ServiceModel;
using System.Web;
using System.Xml.Linq;
using DMFUtilities;
using ServiceTypes = RallaVik.DMF.ServiceTypes;

#endregion
namespace RallaVik.DMF.LocalService.Utilities
{
    /// <summary>
    /// Holds no fields of its own; per-build state travels in a GroupByInfo instance, and the only
    /// state shared between calls is the LocalServiceCache entry written by
    /// GetGroupByRenderListData.
    /// </summary>
    public static class GroupByServiceUtils
    {
        /// <summary>
        /// Loads the view for the filter's list and view name with a fresh call id, then runs the
        /// same build as the overload that takes a view.
        /// </summary>
        internal static void CreateNewGroupByItems(SPListFilter filter, string webUrl, int groupByCurrentPage, bool movePrevious, IDMFItemsCollection items, bool useCache)
        {
            var dmfView = Service.LocalDMFService.GetView(webUrl, filter.ListId.ToString(), filter.ViewName, true, useCache, Guid.NewGuid());
            CreateNewGroupByItems(filter, webUrl, dmfView, groupByCurrentPage, movePrevious, items, useCache);
        }

        /// <summary>
        /// A null GroupByInfo covers every failed check in the build, because each step logs and
        /// returns null. ViewData is assigned only as the build's last step, so a null ViewData
        /// also means the build did not finish. Either case becomes an InvalidListFault rather than
        /// an empty page.
        /// </summary>
        internal static void CreateNewGroupByItems(SPListFilter filter, string webUrl, View view, int groupByCurrentPage, bool movePrevious, IDMFItemsCollection items, bool useCache)
        {
            var groupByInfoObject = GetGroupByInfoObject(filter, webUrl, view, groupByCurrentPage, movePrevious, items.List, Convert.ToInt32(items.CultureID), useCache);
            if (groupByInfoObject?.ViewData == null)
            {
                throw new FaultException<ServiceTypes.DataContracts.InvalidListFault>(new ServiceTypes.DataContracts.InvalidListFault("View resulted in an invalid GroupByInfoObject. Cannot display group", string.Empty));
            }            
            // Runs only after a complete build, because AddGroupByDummyItems clears the existing
            // collection before refilling it.
            AddGroupByDummyItems(items, groupByInfoObject, filter.PageSize);
        }

        /// <summary>
        /// Does nothing without in-place search text or when the collection is empty. Otherwise it
        /// keeps only the items the group matches and assigns a new ObservableCollection instead of
        /// removing entries from the existing instance.
        /// </summary>
        internal static void FilterGroupByItemsByGroupName(SPListFilter filter, GroupByItem groupExpanderDetails, IDMFItemsCollection groupItems)
        {
            if (string.IsNullOrEmpty(filter.InplaceSearchText) || !groupItems.ItemsCollection.Any()) { return; }
            var filteredItems = groupItems.ItemsCollection.Where(groupExpanderDetails.Matches);
            groupItems.ItemsCollection = new ObservableCollection<FileListItem>(filteredItems);
        }

        /// <summary>
        /// Holds one group header read from a row: Value is the formatted header text, Type is the
        /// field type it was read with, and Count comes from the row's COUNT.group column, staying
        /// 0 when that column is absent.
        /// </summary>
        internal class GroupByHeaderValues
        {
            public int Count { get; set; }
            public string Type { get; set; } = string.Empty;
            public string Value { get; set; } = string.Empty;
        }

        /// <summary>
        /// Holds the state for one build. AllGroupItems collects every group found in the rows,
        /// GroupByItems holds only the current page, and the -1 defaults mark limits and counts
        /// that are not yet set.
        /// </summary>
        private class GroupByInfo
        {
            public string ViewData { get; set; }
            /// <summary>
            /// A build without a first-level field internal name is rejected in
            /// CreateNewGroupByInfo.
            /// </summary>
            public bool IsValid => !string.IsNullOrWhiteSpace(GroupByField?.InternalName);
            /// <summary>
            /// Two-level grouping exists only when a parent field was resolved; with a single
            /// FieldRef the parent stays null.
            /// </summary>
            public bool IsSingleLevel => string.IsNullOrWhiteSpace(GroupByParentField?.InternalName);
            public SharePoint.Types.miveRenField GroupByField { get; set; }
            public SharePoint.Types.miveRenField GroupByParentField { get; set; }
            public List<GroupByItem> AllGroupItems { get; set; } = new List<GroupByItem>();
            public List<GroupByItem> GroupByItems { get; set; } = new List<GroupByItem>();
            /// <summary>
            /// Filled from the GroupBy element's GroupLimit attribute, or from the filter's page
            /// size when that attribute is absent; it is the number of first-level groups per page.
            /// </summary>
            public int GroupLimit { get; set; } = -1;
            public int RowLimit { get; set; } = -1;
            /// <summary>
            /// Counts first-level groups across all rows, not just the current page.
            /// </summary>
            public int GroupTotalCount { get; set; } = 0;
            public int WebLcid { get; set; }
            public int GroupStartCount { get; set; } = -1;
            public int GroupEndCount { get; set; } = -1;
            public bool IsExpandedView { get; set; } = false;
        }

        /// <summary>
        /// Runs the build pipeline in order: pre-checks, query parse, field-name extraction, field
        /// refresh, then CreateNewGroupByInfo. Each failure is logged and returns null, which the
        /// caller turns into a fault.
        /// </summary>
        private static GroupByInfo GetGroupByInfoObject(SPListFilter filter, string webUrl, View view, int groupByCurrentPage, bool movePrevious, ImvSpList list, int webCultureLcid, bool useCache)
        {
            #region Pre Checks 
            if (!PreCheck(filter, view))
            {
                Logging.writeWarning("GroupBy pre-check failed - GroupBy item cannot be retrieved.");
                return null;
            }
            #endregion
            // PreCheck only searched the raw text for a GroupBy tag, so the query is parsed here
            // before any element is read.
            var viewQueryXDoc = ViewQueryHelper.GetViewQueryDocument(view.ViewQuery);
            if (viewQueryXDoc == null)
            {
                Logging.writeError("Could not parse ViewQuery. GroupedBy cannot be built.");
                return null;
            }

            // Names come from the FieldRef elements under GroupBy, in document order; that order
            // decides later which field is the outer group and which is the inner one.
            var groupByFields = GetGroupByFieldNames(viewQueryXDoc);
            if (groupByFields == null || groupByFields.Count <= 0)
            {
                Logging.writeError("Grouped fields could not be parsed, or returned a group could less than 1. GroupedBy cannot be built.");
                return null;
            }
            // Must run before CreateNewGroupByInfo, because resolving the group fields and reading
            // header values both look the names up in list.Fields.
            EnsureGroupedFieldsForList(webUrl, list, groupByFields, webCultureLcid, useCache);

            var groupByInfo = CreateNewGroupByInfo(filter, list, view, webUrl, viewQueryXDoc, groupByFields, webCultureLcid, movePrevious, groupByCurrentPage, useCache);
            if (groupByInfo != null)
            {
                return groupByInfo;
            }

            Logging.writeError("Could not create new GroupByInfo.");
            return null;
        }

        /// <summary>
        /// Applies four gates in order: the group-by setting, a view name on the filter, a tree
        /// model of one of the four accepted types, and a closing GroupBy tag in the raw view
        /// query. The first gate that fails logs a warning and returns false.
        /// </summary>
        private static bool PreCheck(SPListFilter filter, View view)
        {
            if (!DMFSettings.Current.EnableGroupByViews.Value)
            {
                Logging.writeWarning("GroupBy Views disabled. GroupByInfo object not required. Returning.");
                return false;
            }

            if (string.IsNullOrEmpty(filter?.ViewName))
            {
                Logging.writeWarning("Unable to determine View name from filter. Cannot Continue to retrieve GroupByInfo object.");
                return false;
            }

            // sanity check - we should only really ever encounter grouped views within the tabbed model for ListVM
            if (!(filter.TreeModel is FolderVM) && !(filter.TreeModel is ListVM) && !(filter.TreeModel is ChoiceVM) && !(filter.TreeModel is TermVM))
            {
                Logging.writeWarning("Filter tree model is not a FolderVM or ListVM");
                return false;
            }

            // ReSharper disable once StringLiteralTypo
            if (!view.ViewQuery.Contains("</GroupBy>"))
            {
                Logging.writeWarning("No GroupBy elements in ViewQuery xml.");
                return false;
            }

            return true;
        }

        /// <summary>
        /// Checks each grouped field name against list.Fields. At the first missing name, it
        /// replaces the whole list.Fields collection with the fields fetched for all grouped names
        /// and stops. This changes the list object the caller passed in, which is the same one
        /// later used to look up fields.
        /// </summary>
        private static void EnsureGroupedFieldsForList(string webUrl, ImvSpList list, List<string> groupByFields, int webCultureLcid, bool useCache)
        {
            // ensure Fields in list contain group-by field(s)
            foreach (var fieldName in groupByFields)
            {
                if (list.Fields.Any(a => a.InternalName == fieldName))
                {
                    continue;
                }
                // this seems to fix group views where list settings have changed
                list.Fields = Service.LocalDMFService.GetViewFields(webUrl, list.Id.ToString(), groupByFields, webCultureLcid, true, useCache, Guid.NewGuid());
                System.Diagnostics.Trace.TraceWarning("Warning - No Fields found for grouped view Field \"{0}\".", fieldName);
                // One refresh is enough, since the fetch already asked for every grouped field
                // name at once.
                break;
            }
        }

        /// <summary>
        /// The order matters: limits and expansion are read from the XML, then row data is fetched
        /// and the group fields resolved. Header values are built only after that, because reading
        /// them needs each field's type and internal name. Paging then works on the collected
        /// headers, and ViewData is set last as the marker of a finished build. A list view
        /// threshold fault is passed on to the caller; any other exception is logged and gives
        /// null.
        /// </summary>
        private static GroupByInfo CreateNewGroupByInfo(SPListFilter filter, ImvSpList list, View view, string webUrl, XContainer viewQueryXDoc, ICollection<string> groupByFields, int webCultureLcid, bool movePrevious, int groupByCurrentPage, bool useCache)
        {
            var groupByInfo = new GroupByInfo { WebLcid = webCultureLcid };
            try
            {
                // Checked on the parsed document as well as on the raw text, since the text search
                // in PreCheck could match content outside a real GroupBy element.
                if (!viewQueryXDoc.Descendants("GroupBy").Any())
                {
                    Logging.writeWarning("Could find GroupBy Element in the viewQueryXDoc. Cannot Continue to retrieve GroupByInfo object. Returning null.");
                    return null;
                }

                // A non-numeric GroupLimit attribute makes Convert.ToInt32 throw here, and the
                // general catch below turns that into a null result.
                groupByInfo.GroupLimit = GetGroupPageLimit(viewQueryXDoc, filter.PageSize);
                groupByInfo.RowLimit = view.RowLimit;
                groupByInfo.IsExpandedView = GetGroupByIsExpanded(viewQueryXDoc);

                var listData = GetGroupByRenderListData(filter, webUrl, view, list, useCache);
                if (listData == null)
                {
                    Logging.writeWarning("GetGroupByRenderListData returned a null reference. Cannot Continue to retrieve GroupByInfo object. Cannot continue.");
                    return null;
                }

                // IsValid is tested after the fields are set, because a resolved field can still
                // have a blank internal name.
                if (!TrySetGroupByInfoFields(list, groupByFields, groupByInfo) || !groupByInfo.IsValid)
                {
                    Logging.writeWarning("Could not get GroupByInfo Fields. Cannot continue.");
                    return null;
                }

                // Must run before paging, because GetPagedGroupByByItems reads only AllGroupItems.
                AddGroupByHeaderNameValues(listData, groupByInfo);

                groupByInfo.GroupByItems = GetPagedGroupByByItems(groupByInfo, movePrevious, groupByCurrentPage);

                groupByInfo.GroupTotalCount = groupByInfo.AllGroupItems.Count(a => a.Level == 1);

                groupByInfo.ViewData = viewQueryXDoc.ToString();
            }
            catch (FaultException<ServiceTypes.DataContracts.ListViewThresholdFault> ex)
            {
                DMFUtilities.Trace.WriteError($"GroupBy view triggered an LVT. \tException:{ex}");
                // Throws a new fault with the same detail, reason and code, so callers see the
                // threshold fault itself instead of the null result that other exceptions give.
                throw new FaultException<ServiceTypes.DataContracts.ListViewThresholdFault>(ex.Detail, ex.Reason, ex.Code);
            }
            catch (Exception ex)
            {
                // Swallows the exception, so GetGroupByInfoObject logs a generic failure and
                // CreateNewGroupByItems raises InvalidListFault instead.
                DMFUtilities.Trace.WriteError(ex.ToString());
                groupByInfo = null;
            }    
            return groupByInfo;
        }

        private static bool TryGetGroupByElement(XContainer queryDoc, out XElement groupByElement)
        {
            // Takes the first GroupBy element found at any depth; any later GroupBy elements are
            // not read for attributes.
            groupByElement = queryDoc.Descendants("GroupBy").Select(c => c).FirstOrDefault();
            return groupByElement != null;
        }

        /// <summary>
        /// A missing attribute and an empty attribute both give an empty string and false, so
        /// callers need to check only the return value.
        /// </summary>
        private static bool TryGetGroupByElementAttribute(XElement groupByElement, string attributeName, out string attributeValue)
        {
            var xAttribute = groupByElement.Attribute(attributeName);
            attributeValue = xAttribute != null && !string.IsNullOrEmpty(xAttribute.Value)
                        ? xAttribute.Value
                        : string.Empty;

            return attributeValue != string.Empty;
        }

        /// <summary>
        /// Example: GroupLimit="30" gives 30. Without a GroupBy element or without the attribute,
        /// the filter's page size, such as 100, is used instead.
        /// </summary>
        private static int GetGroupPageLimit(XContainer queryDoc, int initPageSize)
        {
            if (!TryGetGroupByElement(queryDoc, out XElement groupByElement))
            {
                return initPageSize;
            }
            if (TryGetGroupByElementAttribute(groupByElement, "GroupLimit", out string limit))
            {
                return Convert.ToInt32(limit);
            }
            return initPageSize;
        }

        /// <summary>
        /// A view counts as expanded only when Collapse is present and equals "False" ignoring
        /// case, so a missing attribute or any other value, such as "TRUE", means collapsed.
        /// </summary>
        private static bool GetGroupByIsExpanded(XContainer queryDoc)
        {
            if (!TryGetGroupByElement(queryDoc, out XElement groupByElement))
            {
                return false;
            }
            return TryGetGroupByElementAttribute(groupByElement, "Collapse", out string collapsed) && collapsed.Equals("False", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Applies the same parsing and Collapse rule to any view query XML. XML that cannot be
        /// parsed is logged together with its text and treated as collapsed.
        /// </summary>
        internal static bool IsExpandedGroupByView(string viewXml)
        {
            var viewQueryXDoc = ViewQueryHelper.GetViewQueryDocument(viewXml);
            if (viewQueryXDoc == null)
            {
                Logging.writeError($"Could not parse viewXml. {viewXml}");
                return false;
            }
            return GetGroupByIsExpanded(viewQueryXDoc);
        }

        /// <summary>
        /// Selects one page of first-level groups from AllGroupItems, then appends their
        /// second-level children and stamps the fields and LCID on each entry. Page 0 always starts
        /// from the first group. Later pages anchor on a neighbouring group name found by index,
        /// going forward or, when moving back, through the reversed list. Group names are unique at
        /// level 1, so lookups by name are unambiguous. An anchor index outside the list throws,
        /// and CreateNewGroupByInfo's general catch turns that into a null result.
        /// </summary>
        private static List<GroupByItem> GetPagedGroupByByItems(GroupByInfo groupByInfo, bool movePrevious, int groupByCurrentPage)
        {
            string identifier;
            // The counter starts at 1 and rises after each added group, so the loop stops once it
            // passes GroupLimit, and a GroupLimit of 0 or less still yields one group.
            var itemCounter = 1;
            var groupByItems = new List<GroupByItem>();
            if (groupByCurrentPage == 0)
            {
                groupByInfo.GroupStartCount = itemCounter;
                // 1st page
                foreach (var item in groupByInfo.AllGroupItems.Where(a => a.Level == 1))
                {
                    groupByItems.Add(item);
                    itemCounter++;
                    if (itemCounter > groupByInfo.GroupLimit)
                    {
                        break;
                    }
                }
                // Example: with GroupLimit 10 and 25 groups, ten are added and the counter ends at
                // 11, so the end is 10; with only 4 groups the counter ends at 5 and the end is 4.
                groupByInfo.GroupEndCount = itemCounter - 1;
            }
            else
            {
                // next xth page 
                var listItems =
                    movePrevious
                        ? groupByInfo.AllGroupItems.Where(a => a.Level == 1).Select(a => a.Name).Reverse().ToList()
                        : groupByInfo.AllGroupItems.Where(a => a.Level == 1).Select(a => a.Name).ToList();
                // Worked example with GroupLimit 10, 25 first-level groups, moving to page 1: the
                // forward index is 10*1-1 = 9, so entry 9 is the anchor and the loop starts after
                // it. Moving back to page 1 from page 2: the list is reversed and the index is
                // 25-10*(1+1)-1 = 4, which is group 20 in original order, the first of page 2.
                var lastItemIndex = movePrevious
                    ? listItems.Count - groupByInfo.GroupLimit * (groupByCurrentPage + 1) - 1
                    : groupByInfo.GroupLimit * groupByCurrentPage - 1;
                identifier = listItems[lastItemIndex];
                // Everything before the anchor is dropped; the anchor itself is skipped in the
                // loop, so the page starts with the group after it in the list's current
                // direction.
                listItems = listItems.SkipWhile(p => p != identifier).ToList();
                foreach (var item in listItems)
                {
                    if (item == identifier)
                    {
                        continue;
                    }
                    var matchingGroupByItem = groupByInfo.AllGroupItems.First(a => a.Level == 1 && a.Name == item);
                    groupByItems.Add(matchingGroupByItem);
                    itemCounter++;
                    if (itemCounter > groupByInfo.GroupLimit)
                    {
                        break;
                    }
                }
                // Continuing the backward example, the loop took original zero-based groups 19
                // down to 10. This block restores ascending order by name lookup, and gives a
                // start of 20-9=11 and an end of 20, both one-based.
                if (movePrevious)
                {
                    var tempGroup = new List<GroupByItem>();
                    groupByItems.Where(a => a.Level == 1).Select(a => a.Name).Reverse().ToList().ForEach(k => tempGroup.Add(groupByInfo.AllGroupItems.First(a => a.Level == 1 && a.Name == k)));
                    groupByItems.Clear();
                    groupByItems = tempGroup;
                    // The backward start and end counts come from the anchor's zero-based index in
                    // the original order, which gives the one-based positions of the page's groups.
                    groupByInfo.GroupStartCount = groupByInfo.AllGroupItems.Where(a => a.Level == 1).Select(a => a.Name).ToList().IndexOf(identifier) - (groupByInfo.GroupLimit - 1);
                    groupByInfo.GroupEndCount = groupByInfo.AllGroupItems.Where(a => a.Level == 1).Select(a => a.Name).ToList().IndexOf(identifier);
                }
                else
                {
                    // The anchor is the last group of the previous page. Adding one turns its
                    // zero-based index into a one-based position, and the second one moves to the
                    // next group: anchor index 9 gives a start of 11.
                    groupByInfo.GroupStartCount = groupByInfo.AllGroupItems.Where(a => a.Level == 1).Select(a => a.Name).ToList().IndexOf(identifier) + 1 + 1;
                    // The counter is one more than the number of groups added, so anchor index 9
                    // with ten groups added, which leaves the counter at 11, gives an end of 20;
                    // with only five groups added the end is 9+6=15.
                    groupByInfo.GroupEndCount = groupByInfo.AllGroupItems.Where(a => a.Level == 1).Select(a => a.Name).ToList().IndexOf(identifier) + itemCounter;
                }
            }

            // Children are appended after all the page's first-level groups, so each header stays
            // ahead of its own children only by the Parent link, not by position.
            AddPagedSecondLevelGroupByItems(groupByInfo.AllGroupItems, groupByItems);
            AddPropertiesToGroupByItems(groupByItems, groupByInfo.GroupByField, groupByInfo.GroupByParentField, groupByInfo.WebLcid);
            return groupByItems;
        }

        /// <summary>
        /// Overwrites the field references and LCID on every given item, including the second-level
        /// children appended just before.
        /// </summary>
        internal static void AddPropertiesToGroupByItems(IList<GroupByItem> groupByItems, SharePoint.Types.miveRenField groupByField, SharePoint.Types.miveRenField parentGroupByField, int webLcid)
        {
            foreach (var item in groupByItems)
            {
                item.GroupByField = groupByField;
                item.ParentGroupByField = parentGroupByField;
                item.WebLcid = webLcid;
            }
        }

        /// <summary>
        /// Loops only up to the count taken before any appends, so the children added during the
        /// loop are never scanned for children of their own. A child belongs to a first-level group
        /// when its Parent equals that group's Name.
        /// </summary>
        private static void AddPagedSecondLevelGroupByItems(List<GroupByItem> source, List<GroupByItem> groupByItems)
        {
            if (groupByItems == null || groupByItems.Count <= 0) { return; }
            var listCount = groupByItems.Count;
            for (var i = 0; i < listCount; i++)
            {
                var firstLevelItem = groupByItems[i];
                var pagedSecondLevelItemsQuery = source.Where(a => a.Parent == firstLevelItem.Name && a.Level == 2);
                if (pagedSecondLevelItemsQuery == null) { continue; }
                var pagedSecondLevelItems = pagedSecondLevelItemsQuery.ToList();
                if (pagedSecondLevelItems == null || pagedSecondLevelItems.Count <= 0) { continue; }
                groupByItems.AddRange(pagedSecondLevelItems);
            }
        }

        /// <summary>
        /// Copies the resolved inner field into GroupByField and the outer field into
        /// GroupByParentField, or leaves both untouched and returns false.
        /// </summary>
        private static bool TrySetGroupByInfoFields(ImvSpList list, ICollection<string> groupByFields, GroupByInfo groupByInfo)
        {
            var groupByFieldsResult = GetGroupByFieldsFromList(list, groupByFields);
            if (!groupByFieldsResult.Item1)
            {
                Logging.writeWarning("Could not add List Fields to GroupByInfo object. Cannot continue.");
                return false;
            }
            groupByInfo.GroupByField = groupByFieldsResult.Item2;
            groupByInfo.GroupByParentField = groupByFieldsResult.Item3;
            return true;
        }

        /// <summary>
        /// The last FieldRef becomes the inner group field and the first becomes the parent.
        /// Example: FieldRefs A then B give GroupByField B with parent A. A single FieldRef passes
        /// an empty parent name, which makes the view single-level. With more than two FieldRefs,
        /// the middle ones are not used.
        /// </summary>
        internal static Tuple<bool, SharePoint.Types.miveRenField, SharePoint.Types.miveRenField> GetGroupByFieldsFromList(ImvSpList list, ICollection<string> groupByFields)
        {
            var firstLevelGroupByFieldName = groupByFields.Last();
            var secondLevelGroupByFieldName = groupByFields.First();
            return GetGroupByFields(list, firstLevelGroupByFieldName, groupByFields.Count() > 1 ? secondLevelGroupByFieldName : string.Empty);
        }

        /// <summary>
        /// Returns success plus the inner and parent fields. A blank parent name succeeds with a
        /// null parent, and a lookup that fails for either field returns false with both fields
        /// null.
        /// </summary>
        internal static Tuple<bool, SharePoint.Types.miveRenField, SharePoint.Types.miveRenField> GetGroupByFields(ImvSpList list, string groupByFieldName, string groupByParentFieldName)
        {
            var firstField = GetListField(list.Fields, groupByFieldName);
            if (firstField == null)
            {
                Logging.writeError("Could not retrieve FirstLevel group Field.");
                return new Tuple<bool, SharePoint.Types.miveRenField, SharePoint.Types.miveRenField>(false, null, null);
            }
            if (string.IsNullOrWhiteSpace(groupByParentFieldName))
            {
                return new Tuple<bool, SharePoint.Types.miveRenField, SharePoint.Types.miveRenField>(true, firstField, null);
            }
            var secondField = GetListField(list.Fields, groupByParentFieldName);
            if (secondField != null)
            {
                return new Tuple<bool, SharePoint.Types.miveRenField, SharePoint.Types.miveRenField>(true, firstField, secondField);
            }
            Logging.writeError("Could not retrieve SecondLevel group Field.");
            return new Tuple<bool, SharePoint.Types.miveRenField, SharePoint.Types.miveRenField>(false, null, null);
        }

        /// <summary>
        /// Matches the internal name with case-sensitive equality. A missing type is set to "Text"
        /// on the list's own field object, so the change stays in list.Fields for later callers.
        /// </summary>
        private static SharePoint.Types.miveRenField GetListField(IEnumerable<SharePoint.Types.miveRenField> fields, string fieldName)
        {
            var listField = fields.FirstOrDefault(a => a.InternalName == fieldName);
            if (listField == null)
            {
                System.Diagnostics.Trace.TraceError($"No Fields found for grouped view Field \"{fieldName}\".");
                return null;
            }
            if (string.IsNullOrEmpty(listField.Type))
            {
                System.Diagnostics.Trace.TraceWarning($"Field type returned a null or empty value for group view Field \"{fieldName}\". Assuming type 'Text' but may result in unexpected results");
                listField.Type = "Text";
            }
            return listField;
        }

        private static void AddGroupByHeaderNameValues(ListData listData, GroupByInfo groupByInfo)
        {
            // Two-level views need a parent value for each row, so they take a separate path.
            if (groupByInfo.IsSingleLevel)
            {
                AddSingleLevelGroupHeaders(listData, groupByInfo);
                return;
            }
            AddMultiLevelGroupHeaders(listData, groupByInfo);
        }

        /// <summary>
        /// Each row adds a level-1 group for its value unless one with that name exists, so the
        /// first row seen for a value supplies the count. A row that throws is logged as JSON and
        /// skipped.
        /// </summary>
        private static void AddSingleLevelGroupHeaders(ListData listData, GroupByInfo groupByInfo)
        {
            foreach (var item in listData.Row)
            {
                try
                {
                    var primaryHeaderValues = GetGroupByHeaderValuesForField(item, groupByInfo.GroupByField, false);

                    EnsureGroupByItem(groupByInfo, primaryHeaderValues);
                }
                catch
                {
                    System.Diagnostics.Trace.TraceWarning($"Unable to check RenderListData match \"{Newtonsoft.Json.JsonConvert.SerializeObject(item)}\" for grouped View.");

                }
            }
        }

        /// <summary>
        /// The parent field's value becomes the level-1 group and the inner field's value becomes a
        /// level-2 group under it. The parent's count comes from the first-level column and the
        /// inner count from the second-level column.
        /// </summary>
        private static void AddMultiLevelGroupHeaders(ListData listData, GroupByInfo groupByInfo)
        {
            foreach (var item in listData.Row)
            {
                try
                {
                    var parentHeaderValues = GetGroupByHeaderValuesForField(item, groupByInfo.GroupByParentField, false);
                    var primaryHeaderValues = GetGroupByHeaderValuesForField(item, groupByInfo.GroupByField, true);

                    EnsureGroupByItem(groupByInfo, parentHeaderValues);
                    EnsureGroupByItem(groupByInfo, primaryHeaderValues, parentHeaderValues);
                }
                catch
                {
                    System.Diagnostics.Trace.TraceWarning("Unable to check RenderListData match \"{0}\" for grouped View.", Newtonsoft.Json.JsonConvert.SerializeObject(item));
                }
            }
        }

        /// <summary>
        /// Example: field "Status" reads "Status.COUNT.group", or "Status.COUNT.group2" for the
        /// second level. A non-numeric count throws, and the per-row catch in the callers skips
        /// that row.
        /// </summary>
        private static GroupByHeaderValues GetGroupByHeaderValuesForField(ListItem item, SharePoint.Types.miveRenField field, bool isSecondLevel)
        {
            var headerValues = GetFormattedHeaderValues(item, field);

            var cnt = $"{field.InternalName}.COUNT.group";
            if (isSecondLevel) { cnt += "2"; }
            if (ItemValues.TryGetFieldStringValue("Text", cnt, item, out var fieldValue, out _))
            {
                headerValues.Count = Convert.ToInt32(fieldValue);
            }
            return headerValues;
        }

        /// <summary>
        /// Chooses how to read the header text by field type: calculated and date values come from
        /// the URL-encoded column, users give their title, lookups give "id;#value" (lookupId 3 and
        /// value "Sales" give "3;#Sales"), taxonomy values give their label, and other types are
        /// read as strings. A value that is null or cannot be read becomes an empty string.
        /// </summary>
        internal static GroupByHeaderValues GetFormattedHeaderValues(ListItem item, SharePoint.Types.miveRenField field)
        {
            var fieldName = field.InternalName;
            var type = field.Type;

            var vals = new GroupByHeaderValues { Type = type };

            switch (type)
            {
                case "Calculated":
                case "DateTime":
                    if (TryGetUrlEncodedFieldValue(type, fieldName, item, out var urlEncodedValue))
                    {
                        vals.Value = urlEncodedValue;
                    }
                    break;

                case "User":
                    if (item.TryGetValue(fieldName, out UserValue jUserValue))
                    {
                        vals.Value = jUserValue.title;
                    }
                    break;

                case "Lookup":
                    if (item.TryGetValue(fieldName, out LookupValue jLookUpValue))
                    {
                        vals.Value = $"{jLookUpValue.lookupId};#{jLookUpValue.lookupValue}";
                    }
                    break;

                case "Taxonomy":
                case "TaxonomyFieldType":
                    if (item.TryGetValue(fieldName, out TaxonomyValue jTaxValue))
                    {
                        vals.Value = jTaxValue.Label;
                    }
                    break;

                default:
                    var tempFieldName = fieldName;
                    // This one display field name is read from a different internal name, because
                    // the row values are looked up under that name.
                    if (fieldName == "FileSizeDisplay")
                    {
                        tempFieldName = "File_x0020_Size";
                    }
                    if (ItemValues.TryGetFieldStringValue(vals.Type, tempFieldName, item, out var strValue, out _))
                    {
                        vals.Value = strValue;
                    }
                    break;
            }

            vals.Value = string.IsNullOrEmpty(vals.Value) ? string.Empty : vals.Value;

            return vals;
        }

        /// <summary>
        /// Reads "&lt;field&gt;.urlencoded", unescapes it and splits it on ";#". With several
        /// pieces it takes the second-to-last: "x;#y;#" splits into x, y and an empty piece, which
        /// gives "y", while "x;#y" gives "x". With one piece it takes that piece as it is.
        /// </summary>
        private static bool TryGetUrlEncodedFieldValue(string type, string fieldName, ListItem item, out string value)
        {
            value = string.Empty;
            if (!ItemValues.TryGetFieldStringValue(type, $"{fieldName}.urlencoded", item, out var val, out _)) return false;
            var tempStr = Uri.UnescapeDataString(val).Split(new[] { ";#" }, StringSplitOptions.None);
            var cnt = tempStr.Length;
            if (cnt <= 0)
            {
                value = string.Empty;
                return false;
            }
            value = cnt > 1 ? tempStr[cnt - 2] : tempStr[cnt - 1];
            return true;
        }

        /// <summary>
        /// Level-1 groups are deduplicated by name alone, and a duplicate is ignored without adding
        /// its count.
        /// </summary>
        private static void EnsureGroupByItem(GroupByInfo groupByInfo, GroupByHeaderValues headerValues)
        {
            // contains group-by headers - may contain more than one element
            if (groupByInfo.AllGroupItems.Any(a => a.Level == 1 && a.Name == headerValues.Value))
            {
                return;
            }

            groupByInfo.AllGroupItems.Add(new GroupByItem
            {
                Name = headerValues.Value,
                Level = 1,
                ItemCount = headerValues.Count.ToString(),
                GroupByField = groupByInfo.GroupByField,
                ParentGroupByField = groupByInfo.GroupByParentField,
                WebLcid = groupByInfo.WebLcid
            });
        }

        /// <summary>
        /// Level-2 groups are deduplicated by name and parent together, so the same inner value
        /// under two different parents gives two separate items.
        /// </summary>
        private static void EnsureGroupByItem(GroupByInfo groupByInfo, GroupByHeaderValues headerValues, GroupByHeaderValues parentHeaderValues)
        {
            // Contains 2nd level group-by headers with a parent - may contain more than one element
            if (groupByInfo.AllGroupItems.Any(a => a.Level == 2 && a.Name == headerValues.Value && a.Parent == parentHeaderValues.Value))
            {
                return;
            }
            groupByInfo.AllGroupItems.Add(new GroupByItem
            {
                Name = headerValues.Value,
                Level = 2,
                Parent = parentHeaderValues.Value,
                ItemCount = headerValues.Count.ToString(),
                GroupByField = groupByInfo.GroupByField,
                ParentGroupByField = groupByInfo.GroupByParentField,
                WebLcid = groupByInfo.WebLcid
            });
        }

        /// <summary>
        /// Returns an empty list instead of null when the XML cannot be parsed. An entry is null
        /// when its FieldRef has no Name attribute.
        /// </summary>
        internal static List<string> GetGroupByFieldNames(string viewQuery)
        {
            var viewQueryXDoc = ViewQueryHelper.GetViewQueryDocument(viewQuery);
            if (viewQueryXDoc != null)
            {
                return GetGroupByFieldNames(viewQueryXDoc);
            }
            return new List<string>();
        }

        private static List<string> GetGroupByFieldNames(XDocument viewQueryXDoc)
        {
            return viewQueryXDoc.Descendants("GroupBy").Descendants("FieldRef").Select(p => p.Attribute("Name")?.Value).ToList();
        }

        /// <summary>
        /// The cache key combines list id, view name, filter key, location and search text. A
        /// cached entry is returned only when useCache is set; otherwise it is removed and fetched
        /// again. PageSize is set to 0 on the shared filter while the query is built, which asks
        /// for all rows with no paging, and is put back after the fetch.
        /// </summary>
        private static ListData GetGroupByRenderListData(SPListFilter filter, string webUrl, View view, ImvSpList list, bool useCache)
        {
            var listId = filter.ListId.ToString();
            var filterKey = GetCacheFilterKey(filter);
            var cacheKey = LocalServiceCache.BuildCacheKey("GroupByRenderListData", listId, filter.ViewName, $"{filterKey}-{filter.LocationUriString}-{filter.InplaceSearchText}");
            if (LocalServiceCache.Default.TryGetValue(cacheKey, out ListData listData))
            {
                if (useCache)
                {
                    return listData;
                }
                LocalServiceCache.Default.Remove(cacheKey);
            }
            var callId = Guid.NewGuid();
            var pageSize = filter.PageSize;
            filter.PageSize = 0;
            var viewQuery = ViewQueryHelper.CreateViewQuery(view, filter, list.Fields.ToList(), 0, false, DMFSettings.Current.DisplayFoldersAndDocumentSetsOnTop.Value);
            var viewUrl = UrlUtility.GetServerRelativeUrlFromUrl(list.ListUrl);
            // Without a location, the query runs from the list's own root URL.
            var viewFolderPath = string.IsNullOrWhiteSpace(filter.LocationUriString)
                                            ? viewUrl : UrlUtility.GetServerRelativeUrlFromUrl(filter.LocationUriString);
            var inplaceSearchQuery = ViewQueryHelper.GetInplaceSearchQueryParameter(filter.InplaceSearchText);
            listData = LiteServerUtils.GetListData(webUrl, viewUrl, viewQuery, viewFolderPath, inplaceSearchQuery, callId).ListData;
            // The view's row limit is copied onto the data, including the copy stored in the
            // cache.
            listData.RowLimit = view.RowLimit;
            filter.PageSize = pageSize;
            // Key-filtered requests are not stored, and their keys carry a fresh GUID, so they
            // never find a cached entry either.
            if (!filterKey.Contains("KeyFiltered"))
            {
                LocalServiceCache.Default.Set(cacheKey, listData, null);
            }
            return listData;
        }
        /// <summary>
        /// Key filters produce a unique key that turns caching off. Otherwise only the first column
        /// filter is used, for example "-Filtered-Status-" followed by each condition as
        /// "MatchType:Value", joined with "|".
        /// </summary>
        private static string GetCacheFilterKey(SPListFilter filter)
        {
            if (filter.KeyFilters != null && filter.KeyFilters.Count != 0)
            {
                return $"-KeyFiltered-{Guid.NewGuid()}";
            }

            var filterInfo = filter.ColumnFilters.FirstOrDefault();
            return filterInfo == null || string.IsNullOrEmpty(filterInfo.FieldName)
                ? "NotFiltered"
                : "-Filtered-" + filterInfo.FieldName + "-" + string.Join("|", filterInfo.Conditions.Select(c => $"{c.MatchType}:{c.Value}"));
        }

        /// <summary>
        /// Adds the DrillDown and IsGroupRender parameters when their text is not already present,
        /// then adds a FilterField1 pair for the inner group and, for two-level groups, a
        /// FilterField2 pair for the parent. A query that already has FilterField1 or GroupString
        /// is returned with only the first two parameters added. Example: an empty query gives
        /// "?IsGroupRender=TRUE&amp;DrillDown=1&amp;FilterField1=F&amp;FilterValue1=v".
        /// </summary>
        internal static string GetFilteredGroupQueryString(string query, GroupByItem groupExpanderDetails)
        {
            const string filterQueryStr = "&FilterField1={0}&FilterValue1={1}";
            var queryStr = query.TrimStart('?').TrimStart('&');
            if (!queryStr.Contains("DrillDown=1"))
            {
                queryStr = $"DrillDown=1&{queryStr}";
            }
            if (!queryStr.Contains("IsGroupRender=TRUE"))
            {
                queryStr = $"IsGroupRender=TRUE&{queryStr}";
            }
            queryStr = $"?{queryStr}";
            if (queryStr.Contains("FilterField1=") || queryStr.Contains("GroupString="))
            {
                return queryStr;
            }
            // TrimEnd removes the "&" left after the parameters added to an empty query, so "&&"
            // never appears.
            queryStr = queryStr.TrimEnd('&') + string.Format(filterQueryStr, groupExpanderDetails.GroupByField.InternalName, HttpUtility.UrlEncode(groupExpanderDetails.Name));
            if (groupExpanderDetails.IsSingleLevel)
            {
                return queryStr;
            }
            queryStr += $"&FilterField2={groupExpanderDetails.ParentGroupByField.InternalName}&FilterValue2={HttpUtility.UrlEncode(groupExpanderDetails.Parent)}";
            return queryStr;
        }

        /// <summary>
        /// Builds the GroupString ";#Name;#" for a level-1 group, or ";#Parent;#Name;#" for level 2
        /// or deeper, with a missing part left empty. Example: Parent "A" and Name "B" give
        /// ";#A;#B;#", which is then URL-encoded.
        /// </summary>
        internal static string GetNewGroupByQueryString(GroupByItem groupExpanderDetails)
        {
            var qsString = ";#";
            if (groupExpanderDetails.Level >= 2)
            {
                qsString += string.IsNullOrEmpty(groupExpanderDetails.Parent) ? string.Empty : groupExpanderDetails.Parent;
                qsString += ";#";
            }
            qsString += string.IsNullOrEmpty(groupExpanderDetails.Name) ? string.Empty : groupExpanderDetails.Name;
            qsString += ";#";
            return "&IsGroupRender=TRUE&DrillDown=1&" + "GroupString=" + HttpUtility.UrlEncode(qsString);
        }

        /// <summary>
        /// Adds to the filter's existing column filters without removing any, with the parent's
        /// filter first for two-level groups.
        /// </summary>
        internal static void AddGroupByValuesToFilter(SPListFilter filter, GroupByItem groupExpanderDetails)
        {
            if (!groupExpanderDetails.IsSingleLevel)
            {
                filter.ColumnFilters.Add(new ColumnFilter(groupExpanderDetails.ParentGroupByField.InternalName, groupExpanderDetails.Parent));
            }
            filter.ColumnFilters.Add(new ColumnFilter(groupExpanderDetails.GroupByField.InternalName, groupExpanderDetails.Name));
        }

        /// <summary>
        /// Does nothing without a collection. Otherwise it clears the items, copies the page and
        /// field state into the collection's GroupBy settings, and adds one placeholder for each
        /// displayed group. In two-level views only level-2 groups get placeholders, so a level-1
        /// group with no children shows none.
        /// </summary>
        private static void AddGroupByDummyItems(IDMFItemsCollection existingItems, GroupByInfo groupByInfo, int pageSize)
        {
            if (existingItems == null)
            {
                return;
            }
            existingItems.ItemsCollection.Clear();
            existingItems.GroupBy.GroupByExpanded = groupByInfo.IsExpandedView;
            existingItems.GroupBy.NeedsRefresh = true;
            existingItems.GroupBy.GroupByFieldName = groupByInfo.GroupByField?.InternalName;
            existingItems.GroupBy.GroupByParentFieldName = groupByInfo.GroupByParentField?.InternalName;
            existingItems.GroupBy.GroupByItems = groupByInfo.GroupByItems;

            // Reads the collection's own GroupBy.IsSingleLevel after its field names have been set
            // above.
            var groupsToDisplay = (existingItems.GroupBy.IsSingleLevel)
                ? existingItems.GroupBy.GroupByItems.ToList()
                : existingItems.GroupBy.GroupByItems.Where(a => a.Level == 2).ToList();
            foreach (var groupHeader in groupsToDisplay)
            {
                AddDummyListItemToCollection(existingItems, groupHeader);
            }
            existingItems.GroupBy.GroupByPaged = true;
            existingItems.GroupBy.GroupByPageStartCount = groupByInfo.GroupStartCount;
            existingItems.GroupBy.GroupByPageEndCount = groupByInfo.GroupEndCount;
            existingItems.GroupBy.GroupByTotalCount = groupByInfo.GroupTotalCount;
            existingItems.GroupBy.GroupLimit = groupByInfo.GroupLimit;
            // A view row limit of 0 or less falls back to the filter's page size.
            existingItems.GroupBy.RowLimit = groupByInfo.RowLimit > 0 ? groupByInfo.RowLimit : pageSize;
        }

        /// <summary>
        /// Puts one group's fetched items where its placeholder was. If no placeholder matches, it
        /// removes the group's existing file items and inserts at their position instead, or at the
        /// end of the collection when none match. Next-page info is copied to both the group and
        /// the collection before the insert.
        /// </summary>
        internal static void InsertGroupByItems(IDMFItemsCollection items, IDMFItemsCollection groupItems, GroupByItem groupByItem)
        {
            if (groupByItem == null) { return; }

            groupByItem.NextPageInfo = groupItems.nextPageInfo;
            items.nextPageInfo = groupItems.nextPageInfo;

            var insertIndex = GetDummyFileListItemIndex(items, groupByItem);

            if (insertIndex < 0)
            {
                // did not find matching dummy item
                insertIndex = RemoveExistingGroupByItems(items, groupByItem);
            }
            else
            {
                // found matching dummy item
                // remove dummy item
                items.ItemsCollection.RemoveAt(insertIndex);
            }

            foreach (var groupItem in groupItems.ItemsCollection)
            {
                // Skips an item whose FileName is already anywhere in the collection, so repeated
                // expands do not add duplicates.
                if (!items.ItemsCollection.All(x => x.FileName != groupItem.FileName)) { continue; }
                // set grouped fields so group header and next/previous buttons are added correctly
                AddFileItemFieldToFileListItem(items, groupByItem, groupItem);
                items.ItemsCollection.Insert(insertIndex, groupItem);
                // Incrementing keeps the fetched items in their original order after the insert
                // point.
                insertIndex++;
            }
        }

        /// <summary>
        /// Returns -1 for null or empty input, a missing or invalid GroupBy state, or no match.
        /// Otherwise it returns the index of the first placeholder the group matches.
        /// </summary>
        internal static int GetDummyFileListItemIndex(IDMFItemsCollection items, GroupByItem groupByItem)
        {
            if (groupByItem == null || items?.ItemsCollection == null || items.ItemsCollection.Count <= 0 || items.GroupBy == null || !items.GroupBy.IsValid) { return -1; }
            var firstDummyItem = items.ItemsCollection.FirstOrDefault(i => i is DummyFileListItem && groupByItem.Matches(i));
            return firstDummyItem == null ? -1 : items.ItemsCollection.IndexOf(firstDummyItem);
        }

        /// <summary>
        /// Returns -1 for null or empty input, and the collection count when nothing matches, which
        /// means appending at the end. Otherwise it removes everything from the first to the last
        /// matching SPFileItem inclusive, even non-matching items between them. Example: with a,
        /// g1, x, g2, b, where g1 and g2 match, indices 1 to 3 go, a and b remain, and 1 is
        /// returned. The collection is replaced with a new instance.
        /// </summary>
        internal static int RemoveExistingGroupByItems(IDMFItemsCollection existingItems, GroupByItem groupByItem)
        {
            if (existingItems?.ItemsCollection == null || existingItems.ItemsCollection.Count <= 0 || groupByItem == null) { return -1; }
            if (!existingItems.ItemsCollection.Any()) { return 0; }
            var itemsToRemove = existingItems.ItemsCollection.Where(i => i is SPFileItem && groupByItem.Matches(i)).ToList();
            var totalItemsCnt = existingItems.ItemsCollection.Count();
            if (!itemsToRemove.Any()) { return totalItemsCnt; }
            var tempItems = new ObservableCollection<FileListItem>();
            var firstDummyItemIndex = existingItems.ItemsCollection.IndexOf(itemsToRemove.First());
            var lastDummyItemIndex = existingItems.ItemsCollection.IndexOf(itemsToRemove.Last());

            for (var i = 0; i < totalItemsCnt; i++)
            {
                if (i >= firstDummyItemIndex && i <= lastDummyItemIndex)
                {
                    continue;
                }
                tempItems.Add(existingItems.ItemsCollection[i]);
            }
            existingItems.ItemsCollection = tempItems;
            return firstDummyItemIndex;
        }

        /// <summary>
        /// Stamps the inner group field and value on the item and, for two-level groups, the parent
        /// field and value as well. Exceptions are logged, not thrown, so one item that fails does
        /// not stop an insert or placeholder loop.
        /// </summary>
        public static void AddFileItemFieldToFileListItem<T>(IDMFItemsCollection items, GroupByItem groupByItem, T fileItem) where T : FileListItem
        {
            try
            {
                var list = items?.List;

                AddFileItemFieldToFileListItem(fileItem, list, groupByItem.GroupByField, groupByItem.Name);
                if (groupByItem.IsSingleLevel)
                {
                    return;
                }

                AddFileItemFieldToFileListItem(fileItem, list, groupByItem.ParentGroupByField, groupByItem.Parent);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Could not GroupBy Field to FileListItem. {ex}");
            }
        }

        /// <summary>
        /// When the field already exists, its value is filled in only if it is empty and the new
        /// value is not; an existing value is never overwritten. Otherwise a new FileItemField is
        /// created with the field's type, LCID and the list's schema XML for that field.
        /// </summary>
        private static void AddFileItemFieldToFileListItem<T>(T item, ImvSpList list, RallaVik.DMF.Extensibility.ISPField field, string value) where T : FileListItem
        {
            var type = field.Type;
            var fieldName = field.InternalName;
            if (item.Fields.ContainsKey(fieldName))
            {
                // Despite its name, a true value here means the field is left unchanged.
                var updateField = !string.IsNullOrEmpty(item.Fields[fieldName].Value) || string.IsNullOrEmpty(value);
                if (updateField) { return; }
                item.Fields[fieldName].Value = value;
                return;
            }
            var itemField = new FileItemField(fieldName, fieldName, value, type, fieldName, Guid.NewGuid(), false, type, string.Empty, Convert.ToInt32(field.LCID), list.GetFieldSchemaXml(fieldName), false, false);
            item.Fields.Add(fieldName, itemField);
        }

        /// <summary>
        /// Skips a group that already has a placeholder, and also skips when the collection has no
        /// field-name mappings. The new placeholder carries the group's field values, stamped the
        /// same way InsertGroupByItems stamps the real items.
        /// </summary>
        private static void AddDummyListItemToCollection(IDMFItemsCollection items, GroupByItem groupByItem)
        {
            if (GetDummyFileListItemIndex(items, groupByItem) >= 0) { return; }
            if (items?.FieldNameMappings == null) { return; }
            var item = new DummyFileListItem(items.FieldNameMappings);
            AddFileItemFieldToFileListItem(items, groupByItem, item);
            items.ItemsCollection.Add(item);
        }
    }
}
