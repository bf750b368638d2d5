using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Xml;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceProxy.Cache;
using RallaVik.DMF.ServiceTypes;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.FileOperations
{
    /// <summary>
    /// Fills the choices of the lookup fields of content types from their lookup lists (through
    /// LookupListItemCache, so a list is read once in five minutes).
    /// </summary>
    internal class ContentTypeHelper
    {
        private readonly Server _server;

        internal ContentTypeHelper(Server server)
        {
            _server = server;
        }

        /// <summary>
        /// The document content types of a list (through ContentTypeCache) with their lookup choices;
        /// with documentsOnly false all but the folder ones.
        /// </summary>
        internal static async Task<List<miveRenContentType>> GetDocumentContentTypesAsync(ImvSpList list, string url, Server server, bool documentsOnly = true)
        {
            var lists = new ListsServiceClient(url, server);
            var ids = new miveRenContentTypeInfoCollection(await Task.Run(() => lists.GetListContentTypes(list.Title, string.Empty, list.ParentWebURL)))
                .Items.Where(ct => documentsOnly ? ct.Id.StartsWith("0x0101", StringComparison.OrdinalIgnoreCase) : !ct.Id.StartsWith("0x0120", StringComparison.OrdinalIgnoreCase))
                .Select(ct => ct.Id).ToList();
            var contentTypes = await new ContentTypeCache().GetContentTypesAsync(list, ids, url, lists.Timeout, server);
            new ContentTypeHelper(server).PopulateLookupValues(contentTypes);
            return contentTypes;
        }

        /// <summary>
        /// Replaces the choices of every lookup field whose List is a list id with the items of that
        /// list: the id and the ShowField text, plus the columns the custom field pack filters on.
        /// A list that cannot be read is logged and its field keeps its choices.
        /// </summary>
        internal void PopulateLookupValues(List<miveRenContentType> contentTypes)
        {
            foreach (var contentType in contentTypes ?? new List<miveRenContentType>())
            {
                foreach (var field in contentType.Fields.Where(f => f.IsLookupBaseType || f.IsLookupMultiBaseType))
                {
                    var lookup = field.Lookup;
                    if (!Guid.TryParse(lookup.List, out var listId))
                        continue;
                    try
                    {
                        string showField = string.IsNullOrEmpty(lookup.ShowField) ? "Title" : lookup.ShowField;
                        var columns = new[] { showField, "Active", lookup.CustomFieldPack?.CascadeFilterField }
                            .Where(c => !string.IsNullOrEmpty(c)).Distinct();
                        var document = new XmlDocument();
                        document.LoadXml("<Document><Query/><ViewFields>" +
                                         string.Concat(columns.Select(c => $"<FieldRef Name=\"{System.Security.SecurityElement.Escape(c)}\"/>")) +
                                         "</ViewFields><QueryOptions/></Document>");
                        string webId = Guid.TryParse(lookup.WebId, out var id) ? id.ToString() : contentType.List?.webID.ToString() ?? Guid.Empty.ToString();
                        var items = LookupListItemCache.Default.GetListItems(contentType.List?.ListUrl, listId.ToString(),
                            document.DocumentElement.ChildNodes[0], document.DocumentElement.ChildNodes[1], document.DocumentElement.ChildNodes[2], webId, _server);

                        field.Choices.Clear();
                        foreach (var item in items.Items)
                        {
                            var choice = new Field.Choice(item.Id, item.GetFieldValue("ows_" + showField));
                            foreach (var column in columns)
                                choice.Values[column] = item.GetFieldValue("ows_" + column);
                            field.Choices.Add(choice);
                        }
                    }
                    catch (Exception ex)
                    {
                        DMFUtilities.Trace.WriteError($"Could not read the choices of lookup field {field.InternalName}: {ex}");
                    }
                }
            }
        }
    }
}
