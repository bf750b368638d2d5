/*
 * Reads a rowset XML response into miveRenListItem objects, one per z:row element, and can reorder
 * them by a field's raw text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace RallaVik.SharePoint.Types
{
    public class miveRenListItems
    {
        private const string _nsNameSpace = "http://schemas.microsoft.com/sharepoint/soap/";
        private const string _rsNameSpace = "urn:schemas-microsoft-com:rowset";
        private const string _zNameSpace = "#RowsetSchema";
        /// <summary>
        /// The path is absolute, so the reloaded node must be a listitems element in the soap
        /// namespace holding rs:data; any other shape yields no items.
        /// </summary>
        private const string _rowPath = "/ns:listitems/rs:data/z:row";

        public List<miveRenListItem> Items { get; } = new List<miveRenListItem>();

        public miveRenListItems(XmlNode n)
        {
            var doc = new XmlDocument();
            doc.LoadXml(n.OuterXml);

            var nsmgr = new XmlNamespaceManager(doc.NameTable);
            nsmgr.AddNamespace("ns", _nsNameSpace);
            nsmgr.AddNamespace("rs", _rsNameSpace);
            nsmgr.AddNamespace("z", _zNameSpace);

            var rows = doc.SelectNodes(_rowPath, nsmgr);
            if (rows == null)
                return;

            foreach (XmlNode row in rows)
            {
                var li = new miveRenListItem(row);
                Items.Add(li);
            }
        }

        public void SortItemsByField(string fieldName)
        {
            if (Items.Count <= 1)
                return;

            if (string.IsNullOrWhiteSpace(fieldName))
                return;

            // The ows_ prefix is added only when the first item lacks the name as given but has
            // the prefixed one, so "Title" sorts by "ows_Title".
            var compareFieldName = fieldName;

            var listItem = Items.First();
            if (!listItem.Values.ContainsKey(fieldName) && !fieldName.StartsWith("ows_", StringComparison.OrdinalIgnoreCase) && listItem.Values.ContainsKey("ows_" + fieldName))
                compareFieldName = "ows_" + fieldName;

            // Values compare as strings, so "10" sorts before "9", and items lacking the field
            // sort first as empty text. Clearing and refilling keeps the same Items list instance.
            var sortedItems = Items.OrderBy(item => item.Values.ContainsKey(compareFieldName) ? item.Values[compareFieldName] : string.Empty).ToList();
            Items.Clear();
            foreach (var item in sortedItems)
                Items.Add(item);
        }
    }
}
