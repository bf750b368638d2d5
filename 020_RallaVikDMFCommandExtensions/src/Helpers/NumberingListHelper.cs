/*
 * Finds the newest item in a SharePoint numbering list whose numbering field holds a non-empty
 * value. GetLastValidListItemAsync caches the web URL and asks RestRequests for the last item ID.
 * It then runs one CSOM query over the ID range that starts at that ID. If that finds nothing, it
 * steps back and builds 5000-ID windows with GetViewXmlCollection, loads them all and sends them
 * in one round trip. Every query comes from GetViewXml, which filters on the numbering field,
 * sorts by ID descending and limits rows, so each window yields at most one item.
 */
using RallaVik.DMF.Interop;
using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using System.Linq;
using RallaVik.DMF.CommandExtensions.Internal;
using System.Threading.Tasks;

namespace RallaVik.DMF.CommandExtensions.Helpers
{
    internal class NumberingListHelper
    {
        /// <summary>
        /// Filled lazily by EnsureWebUrlAsync with any trailing slash trimmed; being assigned
        /// outside the constructor, it cannot be readonly.
        /// </summary>
        private string _numberingListWebUrl;
        private readonly string _numberingListTitle;
        private readonly string _numberingFieldName;
        private readonly ClientContext _context;

        internal NumberingListHelper(ClientContext context, string numberingListTitle, string numberingFieldName)
        {
            _context = context;
            _numberingListTitle = numberingListTitle;
            _numberingFieldName = numberingFieldName;
        }
        /// <summary>
        /// Returns null rather than throwing in three cases: when the list reports no positive last
        /// ID, when neither search finds an item, or when any step throws (the exception is
        /// logged).
        /// </summary>
        internal async Task<ListItem> GetLastValidListItemAsync()
        {
            try
            {
                await EnsureWebUrlAsync();

                int lastListItemId = await RestRequests.GetLastItemIdAsync(_numberingListWebUrl, _numberingListTitle);

                // An ID of zero or less is taken as a list with no items, so no CSOM query is
                // sent.
                if (lastListItemId <= 0)
                {
                    Logging.LogInformation("Could note retrieve last ListItem Id. Possibly a new List with not items");
                    return null;
                }

                // This fast path only looks at IDs from the last ID upward, so it succeeds when
                // the last item, or one with a higher ID within 4999, has a non-empty numbering
                // field.
                ListItem listItem = await TryGetLastValidListItemWithoutBatchAsync(lastListItemId);

                if (listItem != null)
                {
                    return listItem;
                }
                Logging.LogInformation("Could not retrieve last valid item without batch. Attempting to Batch find.");
                // Steps back so the batch search covers the window ending at the last ID. For
                // example, last ID 12000 gives a start of 7001 and the single window 7001–12000. A
                // last ID of 4999 or less starts the window at 1.
                lastListItemId = Math.Max(lastListItemId - 4999, 1);
                if (lastListItemId <= 0)
                {
                    Logging.LogError("Could not find valid last item");
                    return null;
                }
                return await TryGetLastValidListItemUsingBatchAsync(lastListItemId);

            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                return null;
            }
        }

        /// <summary>
        /// Must run before any REST call, since RestRequests receives the cached URL. Web.Url is
        /// loaded only when the context has not loaded it yet, so later calls cost no round trip; a
        /// URL ending in "/" is stored without it.
        /// </summary>
        private async Task EnsureWebUrlAsync()
        {
            if (!string.IsNullOrWhiteSpace(_numberingListWebUrl))
                return;

            if (!_context.Web.IsPropertyAvailable("Url"))
            {
                _context.Load(_context.Web, w => w.Url);
                await _context.ExecuteQueryAsync();
            }

            _numberingListWebUrl = _context.Web.Url.TrimEnd('/');
        }

        /// <summary>
        /// Queries IDs lastItemId through lastItemId + 4999 with a row limit of 1. Because results
        /// sort by ID descending, the single item returned is the highest-ID match, or null when
        /// nothing matches.
        /// </summary>
        private async Task<ListItem> TryGetLastValidListItemWithoutBatchAsync(int lastItemId)
        {

            List list = _context.Web.Lists.GetByTitle(_numberingListTitle);
            ListItemCollection itemCollection = list.GetItems(new CamlQuery
            {
                ViewXml = GetViewXml(lastItemId, lastItemId + 4999, 1, _numberingFieldName)
            });
            _context.Load(itemCollection);
            await _context.ExecuteQueryAsync();

            return itemCollection?.FirstOrDefault();
        }

        /// <summary>
        /// Every window query is loaded on the same context before the single ExecuteQueryAsync, so
        /// all windows travel in one request. The collections keep window order, lowest IDs first.
        /// </summary>
        private async Task<ListItem> TryGetLastValidListItemUsingBatchAsync(int lastListItemId)
        {
            List list = _context.Web.Lists.GetByTitle(_numberingListTitle);
            List<ListItemCollection> itemCollections = new List<ListItemCollection>();
            IEnumerable<string> camlQueries = GetViewXmlCollection(_numberingFieldName, lastListItemId, lastListItemId + 4999);
            using (IEnumerator<string> enumerator = camlQueries.GetEnumerator())
            {
                while (enumerator.MoveNext())
                {
                    string viewXml = enumerator.Current;
                    int nextRowLimit = await RestRequests.GetRowLimit(_numberingListWebUrl, _numberingListTitle, lastListItemId);
                    ListItemCollection itemCollection = list.GetItems(new CamlQuery()
                    {
                        ViewXml = viewXml,
                        ListItemCollectionPosition = null
                    });
                    _context.Load(itemCollection);
                    itemCollections.Add(itemCollection);

                }
            }
            await _context.ExecuteQueryAsync();

            // Empty windows are skipped and the item comes from the first window in order that has
            // a match; if every window is empty the result is null.
            return itemCollections.Where(x => x.Count > 0).Select(x => x.FirstOrDefault()).FirstOrDefault();
        }

        /// <summary>
        /// Splits IDs from fromId up to maxId into consecutive 5000-ID windows, treating a fromId
        /// of zero or less as 1. For example fromId 1 and maxId 12000 give 1–5000, 5001–10000 and
        /// 10001–15000, so the last window may run past maxId. When fromId is above maxId the list
        /// is empty.
        /// </summary>
        internal static IList<string> GetViewXmlCollection(string filterFieldName, int fromId, int maxId)
        {
            int fromValue = fromId <= 0 ? 1 : fromId;
            int toValue = fromValue + 4999;
            var viewXmls = new List<string>();
            while (fromValue <= maxId)
            {
                string viewXml = GetViewXml(fromValue, toValue, 1, filterFieldName);
                viewXmls.Add(viewXml);

                fromValue = toValue + 1;
                toValue = fromValue + 4999;
            }
            return viewXmls;
        }

        /// <summary>
        /// Builds the CAML view: the filter field must be neither null nor equal to an empty text
        /// value, and ID must lie between fromId and toId inclusive. Results sort by ID descending
        /// and stop at rowLimit. The field name is inserted as given into both FieldRef attributes.
        /// </summary>
        private static string GetViewXml(int fromId, int toId, int rowLimit, string filterFieldName)
        {
            return "<View>" +
                          "<Query>" +
                            "<Where>" +
                              "<And>" +
                                  "<IsNotNull>" +
                                     "<FieldRef Name='" + filterFieldName + "' />" +
                                  "</IsNotNull>" +
                                  "<And>" +
                                  "<Neq>" +
                                     "<FieldRef Name='" + filterFieldName + "' />" +
                                     "<Value Type='Text'></Value>" +
                                  "</Neq>" +
                                  "<And>" +
                                    "<Geq>" +
                                        "<FieldRef Name=\"ID\" />" +
                                        string.Format(@"<Value Type=""Number"" >{0}</Value>", fromId) +
                                    "</Geq>" +
                                    "<Leq>" +
                                        "<FieldRef Name=\"ID\" />" +
                                        string.Format(@"<Value Type=""Number"" >{0}</Value>", toId) +
                                    "</Leq>" +
                                  "</And>" +
                              "</And>" +
                            "</And>" +
                            "</Where>" +
                            "<OrderBy>" +
                              "<FieldRef Name=\"ID\" Ascending=\"FALSE\" />" +
                            "</OrderBy>" +
                          "</Query>" +
                          string.Format("<RowLimit>{0}</RowLimit>", rowLimit) +
                      "</View>";
        }
    }
}
