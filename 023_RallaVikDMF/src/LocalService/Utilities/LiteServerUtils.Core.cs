using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml;
using Microsoft.SharePoint.Client;
using Newtonsoft.Json.Linq;
using RallaVik.DMF.LocalService.Service;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.SharePoint.WebServices.Core;
using List = Microsoft.SharePoint.Client.List;
using Rest = RallaVik.DMF.ServiceTypes.Rest;
using TaxonomyTerm = RallaVik.DMF.SharePointArtifacts.TaxonomyTerm;

namespace RallaVik.DMF.LocalService.Utilities
{
    /// <summary>
    /// The list details, list items, versions, terms and followed sites of a lite (REST / CSOM) server, as the
    /// service's callers read them.
    /// </summary>
    public partial class LiteServerUtils
    {
        /// <summary>The details of the list at the URL as a "list" element (the shape GetmvSPListFromListData reads).</summary>
        public static XmlElement GetListDetailsFromLiteURL(string webUrl, string listUrl) =>
            GetListDetails(webUrl, $"GetList(@v)?@v='{DMFUtilities.UrlUtility.EscapeAndEncodeServerRelativeUrlComponent(DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(listUrl))}'&");

        /// <summary>The details of the list holding the file.</summary>
        public static XmlElement GetListDetailsFromFileName(string webUrl, string fileName) =>
            GetListDetails(webUrl, $"GetFileByServerRelativeUrl(@v)/ListItemAllFields/ParentList?@v='{DMFUtilities.UrlUtility.EscapeAndEncodeServerRelativeUrlComponent(GetServerRelativeURLForLiteServer(webUrl, fileName))}'&");

        private static XmlElement GetListDetails(string webUrl, string listEndpoint)
        {
            var requestId = Guid.NewGuid();
            try
            {
                webUrl = webUrl.TrimEnd('/');
                var restList = RequestHelper.GetJsonRequestData<Rest.List>(
                    $"{webUrl}/_api/web/{listEndpoint}$select={SharePointRESTData.ListSelectQuery}&$expand={SharePointRESTData.ListExpandQuery}", webUrl, false, requestId);
                var list = restList == null ? null : SharePointRESTData.GetListArtifactFromRestList(restList, Guid.Empty);
                if (list == null) return null;

                var node = new XmlDocument().CreateElement("list");
                void Set(string name, object value) => node.SetAttribute(name, Convert.ToString(value, CultureInfo.InvariantCulture));
                Set("name", list.DisplayText);
                Set("description", list.Description);
                Set("id", list.ID);
                Set("siteid", list.SiteID);
                Set("webid", list.WebID);
                Set("children", list.Children);
                Set("chtoken", list.ChangeToken);
                Set("defaultview", list.DefaultViewTitle);
                Set("serverrelativeurl", DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(list.FullPathString));
                Set("cansave", list.EffectiveBasePermissions.HasFlag(SPBasePermissions.AddListItems));
                Set("hasdocumentsetcontenttype", list.HasDocumentSetContentType);
                Set("metadatanav", list.HasMetadataNavigation);
                Set("hidefoldersnode", list.HideFoldersNode);
                Set("EnableMinorVersion", list.EnableMinorVersion);
                node.OwnerDocument.AppendChild(node);
                return node;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning($"List details for {listEndpoint} on {webUrl} not read. RequestId:{requestId} {ex.Message}");
                return null;
            }
        }

        /// <summary>The list item (file or folder) at the server-relative URL, as the file list shows it.</summary>
        public static SPFileItem CreateLiteListItemFromFileID(Guid listId, string listName, int id, string webUrl, string serverRelativeUrl, Server server) =>
            LocalDMFService.Current.CreateFromFilePath(DMFUtilities.UrlUtility.GetServerUrlFromUrl(webUrl).TrimEnd('/') + serverRelativeUrl, null, webUrl, listId);

        /// <summary>The content of an earlier version ("3.2") of the file, from the web's version history.</summary>
        public static byte[] GetVersionFromFilePath(string webUrl, string filePath, string version)
        {
            var label = version.Split('.');
            var versionId = int.Parse(label[0], CultureInfo.InvariantCulture) * 512 + (label.Length > 1 ? int.Parse(label[1], CultureInfo.InvariantCulture) : 0);
            var webServerRelativeUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(webUrl).TrimEnd('/');
            var fileWebRelativeUrl = GetServerRelativeURLForLiteServer(webUrl, filePath).Substring(webServerRelativeUrl.Length).TrimStart('/');
            return LocalDMFService.Current.DownloadData($"{webUrl.TrimEnd('/')}/_vti_history/{versionId}/{fileWebRelativeUrl}");
        }

        /// <summary>
        /// Validates and saves the field values (internal name → values) on the item at the URL; gives back the fields
        /// the server refused, with its messages.
        /// </summary>
        public static Dictionary<string, string[]> ValidateItems(string webUrl, string url, Dictionary<string, string[]> arg, string fileId)
        {
            var requestId = Guid.NewGuid();
            var updates = new Rest.ValidateUpdateListItemFields();
            foreach (var field in arg)
                updates.formValues.Add(new Rest.ValidateUpdateListItemField { FieldName = field.Key, FieldValue = string.Join(";#", field.Value ?? new string[0]) });

            var endpoint = SharePointRESTData.GetFilePropertyByServerRelativeUrl(webUrl, GetServerRelativeURLForLiteServer(webUrl, url), "ListItemAllFields/ValidateUpdateListItem()");
            var results = RequestHelper.GetJsonPostRequestData<Rest.ValidateUpdateListItemResults>(endpoint, webUrl, updates.ToString(), false, requestId);
            return (results?.results ?? new List<Rest.ValidateUpdateListItemField>())
                .Where(r => r.HasException || !string.IsNullOrEmpty(r.ErrorMessage))
                .ToDictionary(r => r.FieldName, r => new[] { r.ErrorMessage });
        }

        /// <summary>
        /// The terms under the term (or, for an empty term id, at the top of the term set) of the list's managed
        /// metadata field, serialised as a List of TaxonomyTerm.
        /// </summary>
        public static XmlNode GetChildTermsFromLocation(string webUrl, string listName, string fieldName, string termId)
        {
            var termSet = GetTermSetObject(webUrl, listName, fieldName);
            if (termSet == null) return null;

            var lcid = CultureInfoUtils.GetCultureInfo(webUrl, ServiceUtils.GetServerFromUrl(webUrl), true).LCID;
            var terms = string.IsNullOrEmpty(termId)
                ? LocalDMFService.Current.GetChildTermsInTermSet(webUrl, termSet.ID, termSet.StoreID, lcid)
                : LocalDMFService.Current.GetTaxonomyChildTerms(webUrl, termSet.ID, termSet.StoreID, new Guid(termId), termSet.IsKeywords, lcid);
            var taxonomyTerms = terms.Select(t => new TaxonomyTerm(t.Nm, t.Id ?? Guid.Empty, t.Nm) { TermSetID = termSet.ID, ChildCount = t.Cc ?? 0 }).ToList();
            return DMFUtilities.Serializer.SerializeToXmlNode(taxonomyTerms);
        }

        /// <summary>The terms set in the item's managed metadata field.</summary>
        public static List<TaxonomyTerm> GetExistingTerms(string listpath, string listid, int itemid, string fieldname) =>
            GetLiteTermsForItem(GetWebUrlFromUrl(listpath), listid, itemid, fieldname);

        /// <summary>The sites the user follows (SharePoint's social following), for the server's web application.</summary>
        public static List<miveRenSite> GetFollowedSites(string webAppUrl)
        {
            webAppUrl = webAppUrl.TrimEnd('/');
            var followed = RequestHelper.GetJsonRequestData<Rest.ItemProperties>(
                $"{webAppUrl}/_api/social.following/my/followed(types=4)", webAppUrl, false, Guid.NewGuid())?.TryGetSPPropertyValue("Followed/results") as JArray;
            return followed?.Where(site => !string.IsNullOrEmpty((string)site["Uri"]))
                .Select(site => new miveRenSite((string)site["Uri"], (string)site["Name"])).ToList() ?? new List<miveRenSite>();
        }

        /// <summary>The term set (with its term store) as the tree shows it; null when it cannot be read.</summary>
        public static TaxonomyTermSet GetTermSetObject(string webUrl, Guid termSetId, Guid sspId)
        {
            using (var context = new miveRenClientContext(webUrl, false))
            {
                var termSet = Microsoft.SharePoint.Client.Taxonomy.TaxonomySession.GetTaxonomySession(context).TermStores.GetById(sspId).GetTermSet(termSetId);
                context.Load(termSet, t => t.Id, t => t.Name, t => t.IsOpenForTermCreation, t => t.Terms);
                context.ExecuteQuery();
                return new TaxonomyTermSet(termSet.Id, sspId, true, termSet.IsOpenForTermCreation, termSet.IsOpenForTermCreation, termSet.Terms.Count, DateTime.Now, termSet.Name, false);
            }
        }

        /// <summary>The folders (and document sets) directly in the folder (the list's root folder for an empty URL) whose names match the filter.</summary>
        internal static List<miveRenFolder> GetSubFolders(string webUrl, Guid listId, bool showAll, string folderServerRelativeUrl, string filter)
        {
            var filters = DMFUtilities.StringUtils.GetPipeSeparatedTrimmedSplitCollection(filter ?? string.Empty).ToList();
            using (var context = new miveRenClientContext(webUrl, false))
            {
                var list = context.Web.Lists.GetById(listId);
                context.Load(list, l => l.RootFolder.ServerRelativeUrl, l => l.ParentWeb.Id);
                context.Load(context.Site, s => s.Id);
                context.ExecuteQuery();
                var listUrl = list.RootFolder.ServerRelativeUrl;
                if (!TryGetFolderListItemsUsingRenderListData(webUrl, listUrl, string.IsNullOrEmpty(folderServerRelativeUrl) ? listUrl : folderServerRelativeUrl, filters, out var items))
                    return new List<miveRenFolder>();
                return CreateFoldersCollectionFromRestListItems(items, list, filters, context.Site.Id, list.ParentWeb.Id, webUrl, new Dictionary<string, string>());
            }
        }

        /// <summary>The list holding the file at the URL.</summary>
        private static List GetLiteListFromFilePath(miveRenClientContext context, Web web, string webUrl, string url)
        {
            var list = web.GetFileByServerRelativeUrl(GetServerRelativeURLForLiteServer(webUrl, url)).ListItemAllFields.ParentList;
            context.Load(list, l => l.RootFolder, l => l.SchemaXml, l => l.Title, l => l.Fields, l => l.ContentTypes, l => l.RootFolder.ServerRelativeUrl);
            context.ExecuteQuery();
            return list;
        }

        /// <summary>The web's list templates.</summary>
        private static ListTemplateCollection GetListTemplates(ClientContext context)
        {
            var templates = context.Web.ListTemplates;
            context.Load(templates);
            context.ExecuteQuery();
            return templates;
        }
    }
}
