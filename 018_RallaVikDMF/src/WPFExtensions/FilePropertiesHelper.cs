using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Xml;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Profiling;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Windows;
using RallaVik.SharePoint.Types;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.FileOperations
{
    /// <summary>
    /// What a file URL really points to: document ID redirection links (DocIdRedir.aspx?ID=...) resolve
    /// through the local service, internet shortcuts (.url) stored in a library to their target.
    /// </summary>
    public static class FilePropertiesHelper
    {
        private const string DocIdRedirectPage = "/_layouts/15/DocIdRedir.aspx";
        private const string LegacyDocIdRedirectPage = "/_layouts/DocIdRedir.aspx";

        /// <summary>
        /// The id of SharePoint's Content Type column.
        /// </summary>
        public static readonly Guid DefaultContentType = new Guid("c042a256-787d-4a6f-8a8a-cf6ab767f12d");

        public static bool IsDocRedirectionUrl(string url)
        {
            return !string.IsNullOrEmpty(url) && (url.IndexOf(DocIdRedirectPage, StringComparison.OrdinalIgnoreCase) >= 0
                || url.IndexOf(LegacyDocIdRedirectPage, StringComparison.OrdinalIgnoreCase) >= 0);
        }

        /// <summary>
        /// The document a document ID link stands for; any other URL, or an ID the service cannot find,
        /// comes back unchanged.
        /// </summary>
        public static string ResolveRedirectionLink(string url, Server server)
        {
            if (!IsDocRedirectionUrl(url) || !Uri.TryCreate(url, UriKind.Absolute, out Uri uri))
            {
                return url;
            }

            string docId = System.Web.HttpUtility.ParseQueryString(uri.Query)["ID"];
            if (string.IsNullOrEmpty(docId))
            {
                return url;
            }

            string webUrl = url.Substring(0, url.IndexOf("/_layouts/", StringComparison.OrdinalIgnoreCase));
            string resolved = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(service => resolved = service.GetDocumentUrlFromDocId(webUrl, docId));
            return string.IsNullOrEmpty(resolved) ? url : resolved;
        }

        /// <summary>
        /// The target of an internet shortcut (.url) file, otherwise the path itself.
        /// </summary>
        public static string GetActualOrLinkedUrl(string originalPath, string listId = "", Server server = null)
        {
            if (string.IsNullOrEmpty(originalPath) || !string.Equals(Path.GetExtension(originalPath), ".url", StringComparison.OrdinalIgnoreCase))
            {
                return originalPath;
            }

            byte[] data = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(service => data = service.DownloadData(originalPath));
            string target = data == null ? null : Encoding.UTF8.GetString(data)
                .Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries)
                .Where(line => line.StartsWith("URL=", StringComparison.OrdinalIgnoreCase))
                .Select(line => line.Substring(4).Trim())
                .FirstOrDefault();
            return string.IsNullOrEmpty(target) ? originalPath : target;
        }

        /// <summary>
        /// The properties dialog over a list's document content types, filled from the given values
        /// (an item's "ows_" or plain names; ContentType picks the content type).
        /// </summary>
        public static async Task<PropertyDiscoveryWindow> CreatePropertiesDialogAsync(ImvSpList list, ListsServiceClient listsProxy, Server server,
            IDictionary<string, string> values, miveRenListItem item = null)
        {
            var contentTypes = await ContentTypeHelper.GetDocumentContentTypesAsync(list, list.ListUrl, server);
            var prompter = new MetadataPrompter(list, listsProxy, server, server)
            {
                ListItem = item,
                Values = values ?? new Dictionary<string, string>(),
                ContentTypes = contentTypes,
                ContentTypeOrder = contentTypes.Select(ct => ct.Id).ToList(),
            };
            await prompter.InitializeAsync();
            return new PropertyDiscoveryWindow(prompter.PropertyDiscovery, OutlookFileType.File);
        }

        /// <summary>Shows the dialog; true when its values were accepted.</summary>
        public static bool ShowPropertiesDialog(PropertyDiscoveryWindow window) => window.ShowDialog() == true;

        /// <summary>The list item of a file, looked up by its URL and unique id; null when the service finds none.</summary>
        public static miveRenListItem GetListItemFromPath(DMFServiceClient service, string webUrl, string fileUrl, string uniqueId, string listId)
        {
            var node = service.GetListItemsFromPath(webUrl, new Dictionary<string, string> { [fileUrl] = uniqueId }, listId);
            return node == null ? null : new miveRenListItems(node).Items.FirstOrDefault();
        }

        /// <summary>
        /// Saves field values to a list item through the local service (checking the file out and in
        /// when needed); a file name renames it.
        /// </summary>
        public static void UpdateProperties(ListsServiceClient listsService, DMFServiceClient service, ImvSpList list, miveRenListItem item,
            IEnumerable<IFieldValue> fieldValues, Server server, string fileName)
        {
            var properties = fieldValues.Select(fv => new KeyValuePair<string, string>(fv.Field.InternalName, fv.Value)).ToList();
            if (!string.IsNullOrEmpty(fileName))
                properties.Add(new KeyValuePair<string, string>("FileLeafRef", fileName));
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                proxy.UpdateLiteItem(list.ParentWebURL, list.Id, int.Parse(item.Id), CreatePropertyXml(properties), true));
        }

        /// <summary>The values as &lt;properties&gt;&lt;property name=".."&gt;value&lt;/property&gt;, as the local service's item update takes them.</summary>
        private static string CreatePropertyXml(IEnumerable<KeyValuePair<string, string>> values)
        {
            var document = new XmlDocument();
            var root = document.AppendChild(document.CreateElement("properties"));
            foreach (var value in values)
            {
                var property = (XmlElement)root.AppendChild(document.CreateElement("property"));
                property.SetAttribute("name", value.Key);
                property.InnerText = value.Value ?? string.Empty;
            }
            return document.OuterXml;
        }

        /// <summary>
        /// The properties dialog of an item of a list; accepted values are saved to it. Returns the
        /// DialogResultType name (Ok or Cancel).
        /// </summary>
        internal static async Task<string> ShowPropertiesAsync(SPFileItem item)
        {
            var details = await Task.Run(() => new DMFServiceClient(item.ListUrl, item.Server).GetListDetailsFromURL(item.ListUrl));
            var list = new miveRenList(details.FirstChild, item.ListUrl) { ListUrl = item.ListUrl };
            var window = await CreatePropertiesDialogAsync(list, new ListsServiceClient(item.ListUrl, item.Server), item.Server, item.Values);
            if (!ShowPropertiesDialog(window))
                return DialogResultType.Cancel.ToString();
            var discovery = window.PropertyDiscovery;
            var values = discovery.FieldValues.Where(MetadataFieldUtilities.showPromptForField)
                .Concat(FieldValue.CreateForContentType(discovery.SelectedContentType))
                .Select(fv => new KeyValuePair<string, string>(fv.Field.InternalName, fv.Value));
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => proxy.UpdateLiteItem(item.SitePath, list.Id, item.ID,
                CreatePropertyXml(values), true));
            return DialogResultType.Ok.ToString();
        }

        /// <summary>
        /// For a link (.url) item the target: url is set to it, and the target's item comes back
        /// when it is a file (the link item itself when it is a location). Any other item comes back
        /// as its actual item, url unchanged.
        /// </summary>
        public static FileListItem GetActualOrLinkedFileListItem(FileListItem item, ref string url)
        {
            if (!item.IsLink)
                return item.GetActualItem();
            url = GetActualOrLinkedUrl(item.FullFilePath);
            return Path.HasExtension(url) ? SPFileItem.CreateFileFromUrl(url) ?? item : item;
        }

        public static bool IsPathValidFolderOrList(string url, Server server)
        {
            bool valid = false;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(service => valid = service.IsPathValidLocation(url, server));
            return valid;
        }
    }
}
