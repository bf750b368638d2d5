/*
 * Provisions and updates SharePoint content through CSOM. It finds, creates and configures lists,
 * uploads folder, document set and file content, and sets list item values, including managed
 * metadata. It also repairs and reorders content type columns, creates subsites and reads tenant
 * site state. Methods that take only URLs open their own ClientContext from the injected factory
 * and dispose it, while methods handed a ClientContext work inside it and leave its lifetime to
 * the caller. Loads go through RetryHelper.Execute with per-operation attempt counts, and many
 * failures are rethrown as ProvisioningException carrying the method name and inputs.
 * UpdateListWithRetry runs the list update steps in a fixed order, and content uploads recurse
 * through AddContentToLibraryFolder into UpdateListItem and its per-field setters.
 */
using RallaVik.DMF.PnpCore.Domain;
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Components;
using RallaVik.DMF.PnpCore.Domain.Csom;
using RallaVik.DMF.PnpCore.Domain.MV;
using RallaVik.DMF.PnpCore.Domain.PnP;
using RallaVik.DMF.PnpCore.Domain.SP;
using Microsoft.Online.SharePoint.TenantAdministration;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.DocumentSet;
using Microsoft.SharePoint.Client.Taxonomy;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using SiteList = RallaVik.DMF.PnpCore.Domain.PnP.SiteList;
using ContentType = Microsoft.SharePoint.Client.ContentType;
using Site = Microsoft.SharePoint.Client.Site;
using TermSet = Microsoft.SharePoint.Client.Taxonomy.TermSet;
using SiteProperties = Microsoft.Online.SharePoint.TenantAdministration.SiteProperties;

namespace RallaVik.DMF.PnpCore.Helpers
{
    public partial class CsomHelperBase
    {
        /// <summary>
        /// Factory that produces a ClientContext for a given site or site collection URL; every
        /// method here that builds a context from a URL disposes it through a using block.
        /// </summary>
        protected readonly Solutions.Provisioning.Interfaces.IClientContextFactory _clientContextFactory;

        public CsomHelperBase(
            Solutions.Provisioning.Interfaces.IClientContextFactory clientContextFactory
        )
        {
            _clientContextFactory = clientContextFactory;
        }

        /// <summary>
        /// Resolves the list in four steps, stopping at the first hit: by title, then by URL
        /// segment, then (when a category is required and set) giving up unless the category is
        /// DefaultDocumentLibrary, and finally falling back to the site's single default document
        /// library. Returns null when nothing matches, so callers must handle a missing list.
        /// </summary>
        protected List FindList(ClientContext context, string siteUrl, RallaVik.DMF.PnpCore.Domain.MV.SiteList siteList, bool requiresCategory)
        {
            // We try and find the list by title first, which verifies it is the list we are looking for.
            List list = LoadListByTitleWithRetry(context, siteList.Title, false);
            // The title lookup passes throwIfNotFound false, so a miss comes back here as null and
            // the URL path is tried next.
            if (list != null) { return list; }

            // We then attempt to find the list by URL.  This can fail if the content types are different
            // between the list being loaded from the content package and the content types in the site collection.
            //   e.g. The create more document library content type is matched by title and not id
            if (siteList.HasUrlSegment())
            {
                // Builds an absolute list URL from the site URL and the list's segment; the
                // TrimEnd avoids a double slash when siteUrl already ends with '/'.
                CsomList expectedList = LoadListByUrlWithRetry(siteUrl.TrimEnd('/') + "/" + siteList.GetUrlSegment(), siteUrl, false);
                // A list found by URL is reloaded by its real title through the caller's context,
                // this time throwing if it can't be loaded, because LoadListByUrl returns a
                // CsomList from a separate, already disposed context.
                if (expectedList != null)
                { return LoadListByTitleWithRetry(context, expectedList.Title, true); }
            }

            // A list definition tied to a category other than the default document library must
            // not be matched to the default library, so the search ends here with null.
            if (requiresCategory && siteList.HasSpListCategory())
            {
                // Only reached when requiresCategory is true and the category is set; a list with
                // no category still falls through to the default library search.
                if (siteList.SpListCategory.Value != SpListCategory.DefaultDocumentLibrary)
                { return null; }
            }

            // Lastly, if we still haven't found the list, we attempt to find the default document library.
            IEnumerable<CsomListBase> defaultLists = LoadLists(siteUrl).Where(list => list.IsDefaultDocumentLibrary());
            // Exactly one default document library must exist; zero or several candidates are
            // treated as ambiguous and yield null.
            if (defaultLists.Count() == 1)
            {
                CsomListBase csomList = defaultLists.First();
                return LoadListByTitleWithRetry(context, csomList.Title, true);
            }

            return null;
        }

        /// <summary>
        /// Loads a list by title in the caller's context with up to three attempts. A null title is
        /// rejected up front so the retry loop never runs on input that can't succeed.
        /// </summary>
        protected List LoadListByTitleWithRetry(ClientContext context, string listTitle, bool throwIfNotFound)
        {
            if (listTitle == null)
            { throw new ArgumentNullException("listTitle"); }

            // Three attempts for a list within an existing site; site and web loads below allow
            // ten because newly created sites may take longer to become reachable.
            int retryAttempts = 3;

            // Callers that pass false here, such as FindList and GetContentTypeToDeleteFromList,
            // test the result for null.
            return RetryHelper.Execute(() => LoadListByTitle(context, listTitle), retryAttempts, throwIfNotFound);
        }
       
        /// <summary>
        /// Single attempt with throwIfNotFound false; CreateList uses it as a last existence check
        /// and treats null as "create it".
        /// </summary>
        protected List LoadListByTitleWithoutRetry(ClientContext context, string listTitle)
        { return RetryHelper.Execute(() => LoadListByTitle(context, listTitle), 0, false); }
        
        /// <summary>
        /// Does the actual title lookup; GetByTitle is only resolved when ExecuteQuery runs, so a
        /// missing list surfaces as an exception at that call and is rethrown with the title for
        /// diagnostics.
        /// </summary>
        private List LoadListByTitle(ClientContext context, string listTitle)
        {
            try
            {
                List list = context.Web.Lists.GetByTitle(listTitle);
                context.Load(list);
                context.ExecuteQuery();

                return list;
            }
            catch (Exception ex)
            { throw new ProvisioningException(System.Reflection.MethodBase.GetCurrentMethod().Name + "(listTitle:'" + listTitle + "') failed to load list by title. " + ex.Message); }
        }

        /// <summary>
        /// Validates that both URLs are absolute http(s) URLs and that the list URL sits under the
        /// site URL before retrying the load up to three times.
        /// </summary>
        protected CsomList LoadListByUrlWithRetry(string listUrl, string siteUrl, bool throwIfNotFound)
        {
            if (listUrl == null)
            { throw new ArgumentNullException("listUrl"); }
            if (siteUrl == null)
            { throw new ArgumentNullException("siteUrl"); }

            // The prefix test accepts both "http" and "https" since the latter starts with the
            // former.
            if (listUrl.StartsWith("http", StringComparison.OrdinalIgnoreCase) == false)
            { throw new ArgumentException("listUrl is not a valid Url"); }
            if (siteUrl.StartsWith("http", StringComparison.OrdinalIgnoreCase) == false)
            { throw new ArgumentException("siteUrl is not a valid Url"); }
            // Required because LoadListByUrl derives the list path by stripping siteUrl from
            // listUrl; a list outside the site would leave an unusable path.
            if (listUrl.StartsWith(siteUrl, StringComparison.OrdinalIgnoreCase) == false)
            { throw new ArgumentException("listUrl of '" + listUrl + "' is not part of the '" + siteUrl + "' siteUrl"); }

            int retryAttempts = 3;

            return RetryHelper.Execute(() => LoadListByUrl(listUrl, siteUrl), retryAttempts, throwIfNotFound);
        }

        /// <summary>
        /// Opens its own context for the site, finds the list's root folder by its relative path,
        /// reads the list id from the folder's properties, then loads the list with a fixed set of
        /// scalar properties.
        /// </summary>
        private CsomList LoadListByUrl(string listUrl, string siteUrl)
        {
            using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
            {
                Web web = context.Web;

                // Removes the site URL prefix, trims slashes and unescapes, e.g. a site ending in
                // /sites/a and a list URL ending in /sites/a/Shared%20Documents/ give "Shared
                // Documents".
                string listServerRelativeUrl = Uri.UnescapeDataString(listUrl.Replace(siteUrl, string.Empty).Trim('/'));

                Folder folder = web.GetFolderByServerRelativeUrl(listServerRelativeUrl);
                context.Load(folder.Properties);
                context.ExecuteQuery();

                // The folder's vti_listname property holds the owning list's id as a GUID string;
                // a folder that isn't a list root makes this parse or lookup fail and the retry
                // wrapper handles the exception.
                Guid listId = new Guid(folder.Properties["vti_listname"].ToString());
                List list = web.Lists.GetById(listId);
                // Only these properties are requested, so CsomList must rely on no other list
                // property being loaded.
                context.Load(list, l => l.BaseTemplate, l => l.BaseType, l => l.Description, l => l.DocumentTemplateUrl, l => l.Hidden, l => l.Id, l => l.IsApplicationList, l => l.ParentWebUrl, l => l.SchemaXml, l => l.Title);
                context.ExecuteQuery();

                // Both the original absolute URL and the derived relative path are kept on the
                // returned CsomList.
                return new CsomList(list, listUrl, listServerRelativeUrl);
            }
        }

        /// <summary>
        /// Loads a site collection with up to ten attempts; only the site Id is fetched.
        /// </summary>
        protected CsomSite LoadSiteCollectionWithRetry(string siteCollectionUrl, bool throwIfNotFound)
        {
            if (siteCollectionUrl == null)
            { throw new ArgumentNullException("siteCollectionUrl"); }

            int retryAttempts = 10;

            return RetryHelper.Execute(() => LoadSiteCollection(siteCollectionUrl), retryAttempts, throwIfNotFound);
        }

        /// <summary>
        /// Uses a dedicated context for the site collection URL and loads just the Id before
        /// wrapping the site in CsomSite.
        /// </summary>
        private CsomSite LoadSiteCollection(string siteCollectionUrl)
        {
            using (ClientContext context = _clientContextFactory.CreateClient(siteCollectionUrl))
            {
                Site site = context.Site;
                context.Load(site, s => s.Id);
                context.ExecuteQuery();

                return new CsomSite(context.Site, siteCollectionUrl);
            }
        }
                      
        /// <summary>
        /// Loads a web with up to ten attempts, rejecting a null URL before retrying.
        /// </summary>
        protected CsomWeb LoadWebWithRetry(string siteUrl, bool throwIfNotFound)
        {
            if (siteUrl == null)
            { throw new ArgumentNullException("siteUrl"); }

            int retryAttempts = 10;

            return RetryHelper.Execute(() => LoadWeb(siteUrl), retryAttempts, throwIfNotFound);
        }

        /// <summary>
        /// Loads the web's descriptive and template properties in its own context and wraps them in
        /// CsomWeb together with the requested URL.
        /// </summary>
        private CsomWeb LoadWeb(string siteUrl)
        {
            using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
            {
                Web web = context.Web;
                // Configuration and WebTemplate are loaded together so the caller can tell the
                // template variant, along with language and id for matching.
                context.Load(web, w => w.Description, w => w.Title, w => w.ServerRelativeUrl, w => w.WebTemplate, w => w.Configuration, w => w.Language, w => w.Id);
                context.ExecuteQuery();

                return new CsomWeb(web, siteUrl);
            }
        }

        /// <summary>
        /// Recursively mirrors a content tree into a library folder: child folders first, then
        /// document sets, then files. Existing folders are matched by upper-cased name, new ones
        /// created, and each child is descended into with the same content type list, overwrite
        /// flag and diagnostics context. A name already used by the other kind (folder vs document
        /// set) is an error rather than a silent merge.
        /// </summary>
        protected void AddContentToLibraryFolder(ClientContext context, Folder existingParentFolder, SiteListContentBaseItem item, List<ContentType> existingDocumentSetContentTypes, bool overwrite, PackageContext packageContext)
        {
            context.Load(existingParentFolder);
            FolderCollection existingChildFolders = existingParentFolder.Folders;
            context.Load(existingChildFolders);
            context.ExecuteQuery();
            // Keys are upper-cased folder names, so lookups below use Name_HashCode, which must
            // hold the same upper-cased form for an existing folder to be found.
            Dictionary<string, Folder> existingChildFoldersHash = existingChildFolders.ToDictionary(f => f.Name.ToUpper(), f => f);

            foreach (SiteListContentFolder siteListContent_Folder in item.Folders.Values)
            {
                Folder childFolder;
                // An existing folder is reused, but its content type is loaded first to make sure
                // it isn't actually a document set.
                if (existingChildFoldersHash.ContainsKey(siteListContent_Folder.Name_HashCode))
                {
                    // Load the existing folder
                    childFolder = existingChildFoldersHash[siteListContent_Folder.Name_HashCode];
                    ListItem listItemAllFields = childFolder.ListItemAllFields;
                    ContentType existingFolderContentType = listItemAllFields.ContentType;
                    context.Load(listItemAllFields);
                    context.Load(existingFolderContentType);
                    context.ExecuteQuery();

                    // Content type IDs starting with 0x0120D520 are document sets; a plain folder
                    // definition must not write into one.
                    if (existingFolderContentType.StringId.StartsWith("0x0120D520", StringComparison.OrdinalIgnoreCase))
                    { throw new ProvisioningException("Unable to create or update contents of folder with name '" + siteListContent_Folder.Name + "' as a document set with the same name already exists."); }
                }
                else
                {
                    // Create the new folder
                    childFolder = existingParentFolder.Folders.Add(siteListContent_Folder.Name);
                    // The new folder is created before recursing so the child call can load it and
                    // its subfolders from the server.
                    context.ExecuteQuery();
                }

                // Recursion continues into the folder whether it was found or just created, so
                // nested content is always processed.
                AddContentToLibraryFolder(context, childFolder, siteListContent_Folder, existingDocumentSetContentTypes, overwrite, packageContext);
            }

            foreach (SiteListContentDocumentSet siteListContent_DocumentSet in item.DocumentSets.Values)
            {
                Folder existingFolder;
                // An existing entry with the document set's name must be a document set derived
                // from the requested parent type before its columns are updated.
                if (existingChildFoldersHash.ContainsKey(siteListContent_DocumentSet.Name_HashCode))
                {
                    existingFolder = existingChildFoldersHash[siteListContent_DocumentSet.Name_HashCode];
                    ListItem listItemAllFields = existingFolder.ListItemAllFields;
                    ContentType existingFolderContentType = listItemAllFields.ContentType;
                    context.Load(listItemAllFields);
                    context.Load(existingFolderContentType);
                    context.ExecuteQuery();

                    // Exactly 0x0120 is the plain folder content type, so a folder with this name
                    // blocks creating a document set.
                    if (existingFolderContentType.StringId.Equals("0x0120", StringComparison.OrdinalIgnoreCase))
                    { throw new ProvisioningException("Unable to create or update document set with name '" + siteListContent_DocumentSet.Name + "' as a folder with the same name already exists."); }
                    // The existing item's content type must descend from the parent ID in the
                    // package; e.g. parent 0x0120D520 accepts 0x0120D52000AB but not 0x0120.
                    if (existingFolderContentType.StringId.StartsWith(siteListContent_DocumentSet.ParentContentTypeID) == false)
                    { throw new ProvisioningException("Unable to update existing document set with name '" + siteListContent_DocumentSet.Name + "' as the existing Content Type ID '" + existingFolderContentType.StringId + "' is not a child of the parent content type ID '" + siteListContent_DocumentSet.ParentContentTypeID + "' specified in the SiteListContents.xml file."); }
                    
                    this.UpdateDocumentSetColumns(context, existingFolder, existingFolderContentType, siteListContent_DocumentSet, packageContext);
                }
                else
                {
                    // Collects the list's document set content types that descend from the
                    // requested parent ID.
                    List<ContentType> existingDocumentSetContentTypesByParentId = new List<ContentType>();
                    foreach (ContentType existingDocumentSetContentType in existingDocumentSetContentTypes)
                    {
                        if (existingDocumentSetContentType.StringId.StartsWith(siteListContent_DocumentSet.ParentContentTypeID))
                        {
                            existingDocumentSetContentTypesByParentId.Add(existingDocumentSetContentType);
                        }
                    }

                    if (existingDocumentSetContentTypesByParentId.Count == 0)
                    { throw new ProvisioningException("Failed to find matching document set content type with parent id of '" + siteListContent_DocumentSet.ParentContentTypeID + "' in list. See ContentType ParentID in SiteListContents.xml file."); }

                    // The shortest matching ID is the one closest to the parent; e.g. with
                    // candidates 0x0120D52000AB and 0x0120D52000AB00CD the first is chosen.
                    ContentType matchingContentType = existingDocumentSetContentTypesByParentId.OrderBy(contentType => contentType.StringId.Length).First();

                    // The name is escaped for creation, while the lookup below uses the plain name
                    // appended to the parent's server-relative URL.
                    DocumentSet.Create(context, existingParentFolder, Uri.EscapeDataString(siteListContent_DocumentSet.Name), matchingContentType.Id);

                    // Fetches the just-created document set as a Folder so its columns can be set
                    // and its contents added recursively.
                    existingFolder = existingParentFolder.Folders.GetByUrl(existingParentFolder.ServerRelativeUrl + "/" + siteListContent_DocumentSet.Name);

                    this.UpdateDocumentSetColumns(context, existingFolder, matchingContentType, siteListContent_DocumentSet, packageContext);
                }

                // Recurses into the document set with the same rules as a folder, so document sets
                // can hold folders, nested document sets and files.
                AddContentToLibraryFolder(context, existingFolder, siteListContent_DocumentSet, existingDocumentSetContentTypes, overwrite, packageContext);
            }

            // Add/update the files in the content
            FileCollection existingFiles = existingParentFolder.Files;
            context.Load(existingFiles);
            context.ExecuteQuery();
            // Files are keyed by upper-cased name plus extension, matched against
            // NamePlusExtension_HashCode.
            Dictionary<string, Microsoft.SharePoint.Client.File> existingFileHash = existingFiles.ToDictionary(f => f.Name.ToUpper(), f => f);

            foreach (SiteListContentFile file in item.Files.Values)
            {
                // A file is uploaded when it is missing, or always when overwrite is true; an
                // existing file with overwrite false is left untouched.
                if (existingFileHash.ContainsKey(file.NamePlusExtension_HashCode) == false || overwrite == true)
                {
                    try
                    {
                        // The local file is streamed from disk and the stream stays open until
                        // ExecuteQuery has sent it.
                        using (FileStream fs = new FileStream(file.FileEntry.FullName, FileMode.Open, FileAccess.Read))
                        {
                            // Overwrite is passed through so that replacing an existing file only
                            // happens when requested; new files are unaffected by it.
                            FileCreationInformation fileCreationInformation = new FileCreationInformation
                            {
                                ContentStream = fs,
                                Url = file.NamePlusExtension,
                                Overwrite = overwrite
                            };

                            // Each file is sent in its own round trip, so a failure names the
                            // exact file and folder in the wrapped exception.
                            Microsoft.SharePoint.Client.File newFile = existingParentFolder.Files.Add(fileCreationInformation);
                            existingParentFolder.Context.Load(newFile);
                            existingParentFolder.Context.ExecuteQuery();
                        }
                    }
                    catch (Exception ex)
                    { throw new ProvisioningException("Failed to upload file '" + file.FileEntry.FullName + "' to '" + existingParentFolder.ServerRelativeUrl + "'. " + ex.Message, ex); }
                }
            }
        }
        
        /// <summary>
        /// Builds a lookup of the content type's fields by upper-cased internal name and hands it
        /// to UpdateListItem to write the document set's column values onto its folder item.
        /// </summary>
        private void UpdateDocumentSetColumns(ClientContext context, Folder existingFolder, ContentType contentType, SiteListContentDocumentSet documentSet, PackageContext packageContext)
        {
            ListItem listItem = existingFolder.ListItemAllFields;
            FieldCollection fields = contentType.Fields;
            context.Load(existingFolder);
            context.Load(listItem);
            context.Load(fields);
            context.ExecuteQuery();

            // When two fields share an upper-cased internal name, the first one is kept and each
            // later duplicate is only logged to diagnostics.
            Dictionary<string, Field> fieldsHash = new Dictionary<string, Field>();
            foreach (Field field in fields)
            {
                string fieldKey = field.InternalName.ToUpper();
                if (fieldsHash.ContainsKey(fieldKey) == true)
                {
                    packageContext.DiagnosticsAppendLine("Duplicate content type field encountered in " + System.Reflection.MethodBase.GetCurrentMethod().Name);
                    packageContext.DiagnosticsAppendLine(field.InternalName);
                }
                else
                { fieldsHash.Add(fieldKey, field); }
            }

            try
            {
                // Wrapped so the error carries the content type id and folder name alongside the
                // inner failure.
                UpdateListItem(context, listItem, fieldsHash, documentSet.Columns);
            }
            catch (Exception ex)
            { throw new ProvisioningException("Failed to update item with content type id of '" + contentType.StringId + "' and name of '" + existingFolder.Name + "'. " + ex.Message, ex); }
        }

        /// <summary>
        /// Writes each column that has a matching field, keyed by NameHashCode, then saves the item
        /// once more. Columns with no matching field are skipped silently, and if none match
        /// nothing is written.
        /// </summary>
        protected void UpdateListItem(ClientContext context, ListItem listItem, Dictionary<string, Field> fieldsHash, List<SiteListItemColumn> columns)
        {
            try
            {
                // Filtering first lets a column set with no known fields return without any server
                // call.
                IEnumerable<SiteListItemColumn> relevantColumns = columns.Where(c => fieldsHash.ContainsKey(c.NameHashCode));
                if (relevantColumns.Any() == false)
                { return; }

                foreach (SiteListItemColumn column in relevantColumns)
                {
                    Field field = fieldsHash[column.NameHashCode];
                    this.UpdateListItemField(context, listItem, field, column);
                }

                // The per-field setters already call Update and ExecuteQuery; this final save
                // commits anything still queued on the item.
                listItem.Update();
                context.ExecuteQuery();
            }
            catch (Exception ex)
            { throw new ProvisioningException(System.Reflection.MethodBase.GetCurrentMethod().Name + " failed. " + ex.Message, ex); }
        }

        /// <summary>
        /// Dispatches on the field type and wraps any failure with the column name and field type.
        /// </summary>
        private void UpdateListItemField(ClientContext context, ListItem listItem, Field field, SiteListItemColumn column)
        {
            try
            {
                // Managed metadata fields need term lookups and a label|id value, so they take a
                // separate path from all other field types.
                if (IsTaxonomyField(field) == true)
                { this.SetTaxonomyField(context, listItem, field, column); }
                else
                { this.SetNonTaxonomyField(context, listItem, field, column); }
            }
            catch (Exception ex)
            { throw new ProvisioningException("Failed to update list item column with name of '" + column.Name + "' and field type of '" + field.TypeAsString + "'. " + ex.Message, ex); }
        }

        /// <summary>
        /// Both single and multi-valued managed metadata field types count as taxonomy fields; the
        /// comparison ignores case.
        /// </summary>
        private bool IsTaxonomyField(Field field)
        { return field.TypeAsString.Equals("TaxonomyFieldType", StringComparison.OrdinalIgnoreCase) || field.TypeAsString.Equals("TaxonomyFieldTypeMulti", StringComparison.OrdinalIgnoreCase); }

        /// <summary>
        /// Sets a managed metadata field: a blank value clears it, otherwise each listed term is
        /// resolved in the field's term set and the result written as a label|id list.
        /// </summary>
        private void SetTaxonomyField(ClientContext context, ListItem listItem, Field field, SiteListItemColumn column)
        {
            if (string.IsNullOrWhiteSpace(column.Value))
            {
                // Clearing goes through ValidateSetValue with an empty string, the taxonomy
                // field's way of setting an empty value.
                field.ValidateSetValue(listItem, string.Empty);
                listItem.Update();
                context.ExecuteQuery();
                return;

            }

            // The generic Field is cast to TaxonomyField and loaded so its term set id and
            // multi-value setting can be read.
            TaxonomyField taxonomyField = context.CastTo<TaxonomyField>(field);
            context.Load(taxonomyField);
            context.ExecuteQuery();

            CsomTaxonomyField csomTaxonomyField = new CsomTaxonomyField(taxonomyField);

            // FindTermSetTerms throws when a term is missing or ambiguous, so an empty result only
            // happens when the value holds no non-blank terms, e.g. ";;", and then the field is
            // left unchanged.
            List<Term> matchingTerms = FindTermSetTerms(context, csomTaxonomyField, column);
            if (matchingTerms.Any() == true)
            {
                // https://docs.microsoft.com/en-us/sharepoint/dev/schema/fields-element-field
                // Term1Name|Term1GUID;Term2Name|Term2GUID
                StringBuilder stringBuilder = new StringBuilder();
                // Each term adds "Name|Id;", so two terms A and B give "A|idA;B|idB;" with a
                // trailing separator.
                foreach (Term term in matchingTerms)
                { stringBuilder.Append(string.Format("{0}|{1};", term.Name, term.Id)); }

                // ValidateSetValue parses and applies the label|id string on the item, then the
                // item is saved immediately.
                field.ValidateSetValue(listItem, stringBuilder.ToString());
                listItem.Update();
                context.ExecuteQuery();
            }
        }

        /// <summary>
        /// Sets a non-taxonomy field, keyed on the item by column.Name: a blank value clears it,
        /// otherwise the value is converted per field type and the item saved.
        /// </summary>
        private void SetNonTaxonomyField(ClientContext context, ListItem listItem, Field field, SiteListItemColumn column)
        {
            if (string.IsNullOrWhiteSpace(column.Value))
            {
                // Assigning null clears the column whatever its type.
                listItem[column.Name] = null;
                listItem.Update();
                context.ExecuteQuery();
                return;
            }

            // Only date, multi-choice and user fields get conversion; every other type receives
            // the raw string and relies on SharePoint's own conversion.
            switch (field.FieldTypeKind)
            {
                case FieldType.DateTime:
                    DateTime dt;
                    // Dates must be ISO 8601; anything else fails with a FormatException naming
                    // the column and value.
                    bool result = DateTimeHelper.TryParseISO8601String(column.Value, out dt);
                    if (result == false)
                    { throw new FormatException("Unable to set date for '" + column.Name + "' column, as '" + column.Value + "' is not a valid ISO 8601 date time string."); }
                    listItem[column.Name] = dt;
                    break;
                case FieldType.MultiChoice:
                    // Splits on ';', drops blank entries, trims and removes case-insensitive
                    // duplicates keeping the first spelling, e.g. "Red; Blue;red" gives ["Red",
                    // "Blue"].
                    IEnumerable<string> choices = column.Value.Split(';').Where(choice => string.IsNullOrWhiteSpace(choice) == false).Select(choice => choice.Trim()).Distinct(StringComparer.OrdinalIgnoreCase);
                    // If every entry was blank, nothing is assigned and the existing choices
                    // remain, though the item is still saved below.
                    if (choices.Any() == true)
                    { listItem[column.Name] = choices.ToArray(); }
                    break;
                case FieldType.User:
                    // The value is treated as a login name and resolved to a site user; an unknown
                    // user makes the following ExecuteQuery fail.
                    listItem[column.Name] = context.Web.EnsureUser(column.Value);
                    break;
                default:
                    listItem[column.Name] = column.Value;
                    break;
            }

            // The item is saved per field, so each conversion error is raised for the field that
            // caused it.
            listItem.Update();
            context.ExecuteQuery();
        }

        /// <summary>
        /// Resolves each ';'-separated label in the field's value to exactly one term in the
        /// field's term set from the default site collection term store. Zero or several matches, a
        /// missing term set, or several labels for a single-valued field all throw, wrapped with
        /// the term set name and original value.
        /// </summary>
        private List<Term> FindTermSetTerms(ClientContext context, CsomTaxonomyField csomTaxonomyField, SiteListItemColumn column)
        {
            try
            {
                List<Term> matchingTerms = new List<Term>();

                TaxonomySession taxonomySession = TaxonomySession.GetTaxonomySession(context);
                TermStore termStore = taxonomySession.GetDefaultSiteCollectionTermStore();
                // The term set is fetched by id, so a renamed term set still resolves; TermSetName
                // is used only in messages.
                TermSet termSet = termStore.GetTermSet(csomTaxonomyField.TermSetId); ;
                context.Load(termSet);
                context.ExecuteQuery();

                // A term set that doesn't exist still returns a proxy; ServerObjectIsNull being
                // true (or unset) after loading is what shows it is missing.
                if (termSet == null || (termSet.ServerObjectIsNull == null || termSet.ServerObjectIsNull.Value == true))
                { throw new ProvisioningException("Failed to find Term Set with name of '" + csomTaxonomyField.TermSetName + "'."); }

                // Same splitting as multi-choice values: blanks dropped, entries trimmed,
                // case-insensitive duplicates removed.
                IEnumerable<string> searchTerms = column.Value.Split(';').Where(tag => string.IsNullOrWhiteSpace(tag) == false).Select(tag => tag.Trim()).Distinct(StringComparer.OrdinalIgnoreCase);
                // Checked before any term lookup, so a single-valued field given "A;B" fails
                // without server calls.
                if (searchTerms.Count() > 1 && csomTaxonomyField.IsTypeTaxonomySingle())
                { throw new ProvisioningException("The provided value '" + column.Value + "' contains multiple terms, however the destination field '" + column.Name + "' only supports a single term."); }

                foreach (string searchTerm in searchTerms)
                {
                    // Exact match against any label, not only default labels, returning at most 20
                    // terms and leaving out terms that are unavailable for tagging.
                    LabelMatchInformation lmi = new LabelMatchInformation(context)
                    {
                        TermLabel = searchTerm,
                        DefaultLabelOnly = false,
                        StringMatchOption = StringMatchOption.ExactMatch,
                        ResultCollectionSize = 20,
                        TrimUnavailable = true
                    };

                    TermCollection matchingFoundTerms = termSet.GetTerms(lmi);
                    context.Load(matchingFoundTerms);
                    context.ExecuteQuery();

                    // Exactly one match is required; e.g. a label shared by two terms in the set
                    // throws rather than picking one.
                    if (matchingFoundTerms.Count == 1)
                    { matchingTerms.Add(matchingFoundTerms[0]); }
                    else if (matchingFoundTerms.Count > 1)
                    { throw new ProvisioningException(string.Format("Found multiple ('{0}') matching terms for the search term '{1}'.", matchingFoundTerms.Count, searchTerm)); }
                    else
                    { throw new ProvisioningException("Found no matching terms for the seach term '" + searchTerm + "'."); }
                }

                // Terms come back in the order the labels appeared in the value.
                return matchingTerms;
            }
            catch (Exception ex)
            { throw new ProvisioningException(System.Reflection.MethodBase.GetCurrentMethod().Name + "(termSetName='" + csomTaxonomyField.TermSetName + "',searchTerms='" + column.Value + "') failed. " + ex.Message, ex); }
        }

        
        /// <summary>
        /// For each repair column that has repair properties, finds its field and field link on the
        /// list content type and sets the Hidden and ReadOnly flags on the field link to the
        /// expected values. The content type is saved only when a property actually changed, and
        /// each change is written to diagnostics.
        /// </summary>
        protected void UpdateSiteListAdditionalSettingsRepairColumns(string siteUrl, GenericSiteList siteList, ClientContext context, List<SiteListContentTypeRepairColumn> siteList_ContentType_RepairColumns, ContentType existingListContentType, PackageContext packageContext)
        {
            

            // An empty repair list returns before any server call.
            if (siteList_ContentType_RepairColumns.Any() == false)
            { return; }
            
            foreach (SiteListContentTypeRepairColumn repairColumn in siteList_ContentType_RepairColumns)
            {
                if (repairColumn.HasRepairProperties() == false)
                { continue; }

                // The content type's fields and field links are reloaded for each repair column,
                // so changes saved for an earlier column are visible to later ones.
                Microsoft.SharePoint.Client.FieldCollection fieldCollection = existingListContentType.Fields;
                Microsoft.SharePoint.Client.FieldLinkCollection fieldLinkCollection = existingListContentType.FieldLinks;
                context.Load(existingListContentType);
                context.Load(fieldCollection);
                context.Load(fieldLinkCollection);
                context.ExecuteQuery();

                // Find the field with the matching column name, grab the ID from that (bear in mind it could have spaces etc.)
                Field field = fieldCollection.FirstOrDefault(f => f.InternalName.Equals(repairColumn.Name));
                // The field is matched by exact, case-sensitive internal name; a column not
                // present on the content type is skipped.
                if (field == null)
                { continue; }

                // We will take the clone the field and modify the properties to the live site collection field.  Can't see a way of doing this without using a catalog which we don't have access to.
                FieldLink fieldLink = fieldLinkCollection.FirstOrDefault(fl => fl.Name.Equals(field.InternalName));
                // Repairs are applied to the field link, so a field without a link on this content
                // type is skipped.
                if (fieldLink == null)
                { continue; }

                // Only the link properties that may be read or changed below are loaded.
                context.Load(fieldLink, fl => fl.Name, fl => fl.Hidden, fl => fl.ReadOnly, fl => fl.DisplayName, fl => fl.ShowInDisplayForm);
                context.ExecuteQuery();

                // Cycles through the properties, compares current to expected, then amends the field, and the associated 'FieldLink' to ensure the correct value.
                bool hasChanges = false;
                foreach (SiteListContentTypeRepairColumnProperty property in repairColumn.RepairProperties.Properties)
                {
                    // Property names match case-insensitively; only READONLYFIELD and HIDDEN are
                    // acted on and any other name is ignored.
                    string upperPropertyName = property.Name.ToUpper();
                    switch (upperPropertyName)
                    {
                        case "READONLYFIELD":
                            bool readOnly;
                            // Skipped when the value isn't a valid boolean, when the field already
                            // has that value, or when the property isn't marked to apply to the
                            // field link; the comparison reads the field but the change is made on
                            // the field link.
                            if (bool.TryParse(property.CorrectValue, out readOnly) == false || field.ReadOnlyField == readOnly || property.HasFieldLinkProperty() == false)
                            { break; }
                            fieldLink.ReadOnly = readOnly;
                            hasChanges = true;
                            string readonlyDiagnostics = "'" + existingListContentType.Name + "' content type, '" + repairColumn.Name + "' field, set '" + property.Name + "' property to '" + property.CorrectValue + "'.";
                            packageContext.DiagnosticsAppendLineIndented(System.Reflection.MethodBase.GetCurrentMethod().Name + "(siteUrl='" + siteUrl + "';listTitle='" + siteList.Title + "'):RepairColumns:RepairedColumn:" + readonlyDiagnostics);
                            break;
                        case "HIDDEN":
                            bool hidden;
                            // Same three skip conditions as the read-only case, applied to Hidden.
                            if (bool.TryParse(property.CorrectValue, out hidden) == false || field.Hidden == hidden || property.HasFieldLinkProperty() == false)
                             { break; }
                            fieldLink.Hidden = hidden;
                            hasChanges = true;
                            string hiddenDiagnostics = "'" + existingListContentType.Name + "' content type, '" + repairColumn.Name + "' field, set '" + property.Name + "' property to '" + property.CorrectValue + "'.";
                            packageContext.DiagnosticsAppendLineIndented(System.Reflection.MethodBase.GetCurrentMethod().Name + "(siteUrl='" + siteUrl + "';listTitle='" + siteList.Title + "'):RepairColumns:RepairedColumn:" + hiddenDiagnostics);
                            break;
                    }
                }

                if (hasChanges == true)
                {
                    // Update(false) saves the list content type without pushing the change to any
                    // child content types.
                    existingListContentType.Update(false);
                    context.ExecuteQuery();
                }
            }
        }

        /// <summary>
        /// Reorders the content type's field links so the listed columns come first in the given
        /// order; an empty list makes no server call.
        /// </summary>
        protected void UpdateSiteListAdditionalSettingsReOrderColumns(ClientContext context, List<SiteListContentTypeColumn> siteList_ContentType_Columns, ContentType existingListContentType)
        {
            // Try and re-order the columns in the list - This could fail if the site columns are 'in-use' within the list and have a different order.
            if (siteList_ContentType_Columns.Any())
            {
                // The field links must be loaded before Reorder can be queued on the collection.
                FieldLinkCollection fieldLinkCollection = existingListContentType.FieldLinks;
                context.Load(fieldLinkCollection);
                context.ExecuteQuery();

                // To re-order, we simply pass in the names of the fields, and any others in the list, stays in the same order.
                string[] columnsArray = siteList_ContentType_Columns.Select(column => column.Name).ToArray();
                // Names not in the array keep their relative order after the listed ones.
                fieldLinkCollection.Reorder(columnsArray);

                // Saved without updating child content types, so only this list content type
                // changes.
                existingListContentType.Update(false);
                context.ExecuteQuery();
            }
        }

        /// <summary>
        /// Returns the site collection's lock state from the tenant; any failure is logged and
        /// reported as "Unknown" instead of thrown.
        /// </summary>
        protected string LoadSiteCollectionState(Tenant tenant, string siteUrl, PackageContext packageContext)
        {
            try
            {
                SiteProperties siteProperties = tenant.GetSitePropertiesByUrl(siteUrl, false);
                tenant.Context.Load(siteProperties);
                tenant.Context.ExecuteQuery();
                return siteProperties.LockState;
            }
            catch (Exception ex)
            { packageContext.DiagnosticsAppendLineIndented(System.Reflection.MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "'. " + ex.Message); }

            // Reached only after an exception, so callers must treat "Unknown" as "could not
            // read".
            return "Unknown";
        }

        /// <summary>
        /// Returns the site collection's provisioning status from the tenant, or "Unknown" after
        /// logging any failure.
        /// </summary>
        protected string LoadSiteCollectionStatus(Tenant tenant, string siteUrl, PackageContext packageContext)
        {
            try
            {
                SiteProperties siteProperties = tenant.GetSitePropertiesByUrl(siteUrl, false);
                tenant.Context.Load(siteProperties);
                tenant.Context.ExecuteQuery();
                return siteProperties.Status;
            }
            catch (Exception ex)
            { packageContext.DiagnosticsAppendLineIndented(System.Reflection.MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "'. " + ex.Message); }

            // The same "Unknown" fallback as LoadSiteCollectionState, returned only after an
            // exception.
            return "Unknown";
        }

        /// <summary>
        /// Treats a web as no-script when the current user lacks AddAndCustomizePages on it; only
        /// checked for Office 365.
        /// </summary>
        protected bool IsNoScriptSite(ClientContext context, Web web, bool isOffice365)
        {
            // Non-Office 365 environments are never treated as no-script, and no server call is
            // made for them.
            if (isOffice365 == false)
            { return false; }

            // https://msdn.microsoft.com/en-us/library/office/jj244574.aspx
            context.Load(web, w => w.EffectiveBasePermissions);
            context.ExecuteQuery();
            // Without AddAndCustomizePages, customizations such as navigation changes are blocked,
            // which CreateSiteBase uses to skip them.
            return web.EffectiveBasePermissions.Has(PermissionKind.AddAndCustomizePages) == false;
        }

        /// <summary>
        /// Creates the list from the definition's title, URL and template in its own context, or
        /// returns the existing list of that title unchanged.
        /// </summary>
        protected List CreateList(string siteUrl, RallaVik.DMF.PnpCore.Domain.PnP.SiteList siteList)
        {
            using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
            {
                // Do a final check to see if the list already exists (should have been caught in the step above), if found we just return it.
                List existingList = LoadListByTitleWithoutRetry(context, siteList.Title);
                // An existing list is returned as it is; none of its properties are updated here.
                if (existingList != null)
                { return existingList; }

                Web web = context.Web;
                // The URL becomes the list's address and the template type comes from the
                // definition as an integer.
                ListCreationInformation listCreationInformation = new ListCreationInformation
                {
                    Title = siteList.Title,
                    Url = siteList.Url,
                    TemplateType = siteList.GetTemplateTypeInt()
                };

                // The description is only assigned when the definition has one, leaving
                // SharePoint's default otherwise.
                if (siteList.HasDescription())
                {
                    listCreationInformation.Description = siteList.Description;
                }

                // The list is added and saved in one round trip.
                existingList = web.Lists.Add(listCreationInformation);
                existingList.Update();
                context.ExecuteQuery();
                return existingList;
            }
        }

        /// <summary>
        /// Updates a list in fixed order, each step retried five times and throwing on final
        /// failure: set list properties, capture the content type to delete, add bindings, update
        /// field refs, update views, delete the captured content type, and set the default content
        /// type.
        /// </summary>
        protected void UpdateListWithRetry(ListOperationType listOperationType, string siteUrl, ComponentSiteLists siteListComponent, SiteList siteList, PackageContext packageContext)
        {
            // This is wrapped in a CalAction, as if the 'context.Load()' call fails, it is lost forever and causes the batch to end on it.
            RetryHelper.Execute(() => this.CreateSiteListUpdateProperties(siteUrl, siteList), 5, true);

            // With no bindings, field refs or views only the list properties are updated.
            if (siteList.ContentTypeBindings.Count == 0 && siteList.FieldRefs.Count == 0 && siteList.ListViews.Count == 0)
            { return; }

            // Captured before new content types are added so it is the list's original first
            // content type, not one of the newly bound ones.
            ContentType contentTypeToDelete = RetryHelper.Execute(() => GetContentTypeToDeleteFromList(siteUrl, siteList), 5, true);

            // Bindings are added before field refs and views, which may depend on the new content
            // types' fields.
            RetryHelper.Execute(() => AddContentTypesToList(siteUrl, siteListComponent, siteList), 5, true);

            RetryHelper.Execute(() => UpdateListFieldRefs(siteUrl, siteListComponent, siteList, packageContext), 5, true);

            // Views are handled after field refs so view fields exist when the new views are
            // created.
            RetryHelper.Execute(() => UpdateListViews(listOperationType, siteUrl, siteListComponent, siteList, packageContext), 5, true);

            // Deletion comes after views so the list still has the new content types when the
            // original one is removed.
            RetryHelper.Execute(() => DeleteContentTypeFromList(listOperationType, siteUrl, siteListComponent, siteList, contentTypeToDelete), 5, true);

            // The default is set last, once the final set of list content types is in place.
            RetryHelper.Execute(() => EnsureDefaultContentType(siteUrl, siteListComponent, siteList), 5, true);
        }

        /// <summary>
        /// Returns the list's first content type, checking that it descends from the document
        /// (0x0101) or item (0x01) content type. Throws for an empty list or an ID of any other
        /// shape.
        /// </summary>
        protected ContentType GetContentTypeToDeleteFromList(string siteUrl, SiteList siteList)
        {
            using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
            {
                // throwIfNotFound is false here, so a missing list leaves existingList null and
                // the following load fails, which the caller's retry wrapper sees.
                List existingList = LoadListByTitleWithRetry(context, siteList.Title, false);
                Web web = context.Web;
                context.Load(web, theWeb => theWeb.AvailableContentTypes);
                context.Load(existingList, theList => theList.ContentTypes);
                context.ExecuteQuery();
                // The first entry in the list's content types is treated as the one to remove
                // later.
                ContentType existingListContentType = existingList.ContentTypes.FirstOrDefault();
                if (existingListContentType == null)
                { throw new ProvisioningException("Failed to find the existing content type in the list."); }

                // Need to check for '0x01' because the CT could have no document associated with it.
                if (existingListContentType.StringId.IndexOf("00") < 1)
                { throw new ProvisioningException("Invalid content type id of '" + existingListContentType.StringId + "'."); }

                // The root is the part before the first "00", e.g. "0x0101009A..." gives "0x0101"
                // and "0x0100AB..." gives "0x01".
                string rootContentTypeId = existingListContentType.StringId.Substring(0, existingListContentType.StringId.IndexOf("00"));
                // Only document and item roots are accepted, so a folder-based or other content
                // type here throws.
                if (rootContentTypeId != "0x0101" && rootContentTypeId != "0x01")
                { throw new ProvisioningException("Invalid root content type id of '" + rootContentTypeId + "'."); }

                return existingListContentType;
            }
        }

        /// <summary>
        /// Applies list-level properties (currently whether content types are enabled) to an
        /// existing list, wrapping any failure with the site and list URL.
        /// </summary>
        protected void CreateSiteListUpdateProperties(string siteUrl, RallaVik.DMF.PnpCore.Domain.PnP.SiteList siteList)
        {
            try
            {
                using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
                {
                    List existingList = this.LoadListByTitleWithRetry(context, siteList.Title, true);
                    // Content types must be enabled for the bindings added later to show on the
                    // list.
                    existingList.ContentTypesEnabled = siteList.ContentTypesEnabled;
                    existingList.Update();
                    context.ExecuteQuery();
                }
            }
            catch (Exception ex)
            { throw new ProvisioningException(System.Reflection.MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "', siteList.Url:'" + siteList.Url + "') failed. " + ex.Message, ex); }
        }

        /// <summary>
        /// Adds each bound content type from the site's available content types unless the list
        /// already has it or a child of it; all additions are sent in one final round trip.
        /// </summary>
        protected void AddContentTypesToList(string siteUrl, ComponentSiteLists siteListComponent, SiteList siteList)
        {
            if (siteList.ContentTypeBindings.Any() == false)
            { return; }

            using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
            {
                List existingList = LoadListByTitleWithRetry(context, siteList.Title, true);
                Web web = context.Web;
                context.Load(web, w => w.AvailableContentTypes);
                context.Load(existingList, l => l.ContentTypes);
                context.ExecuteQuery();

                // Keyed by full content type ID; list content type IDs extend the site ID they
                // were added from.
                Dictionary<string, ContentType> existingListContentTypesHash = existingList.ContentTypes.ToDictionary(ct => ct.Id.StringValue, ct => ct);
                foreach (ContentTypeBinding contentTypeBinding in siteList.ContentTypeBindings)
                {
                    // A list content type whose ID starts with the binding ID counts as already
                    // present, e.g. binding 0x0101AB is satisfied by list type 0x0101AB00CD.
                    string alreadyExistsContentTypeId = existingListContentTypesHash.Keys.FirstOrDefault(Id => Id.StartsWith(contentTypeBinding.ContentTypeID, StringComparison.OrdinalIgnoreCase));
                    if (alreadyExistsContentTypeId != null)
                    { continue; }

                    // Picks the first available site content type starting with the binding ID, so
                    // a binding may resolve to a child of the named type when the exact one isn't
                    // first.
                    var availableContentType = web.AvailableContentTypes.FirstOrDefault(ct => ct.Id.StringValue.StartsWith(contentTypeBinding.ContentTypeID, StringComparison.OrdinalIgnoreCase));
                    if (availableContentType == null)
                    { throw new ProvisioningException("Content type with '" + contentTypeBinding.ContentTypeID + "' id is not present in the site collection."); }

                    // Queued only; nothing is added until the ExecuteQuery below, so one missing
                    // binding throws before any are added.
                    existingList.ContentTypes.AddExistingContentType(availableContentType);
                }

                // Commits every queued addition together.
                context.ExecuteQuery();
            }
        }

        /// <summary>
        /// Replaces or extends the list's views: existing visible views are renamed as marked for
        /// deletion when required, new views are added, and the marked ones are then deleted.
        /// </summary>
        protected void UpdateListViews(ListOperationType listOperationType, string siteUrl, ComponentSiteLists siteListComponent, SiteList siteList, PackageContext packageContext)
        {
            if (siteList.ListViews.Any() == false)
            { return; }

            using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
            {
                List existingList = LoadListByTitleWithRetry(context, siteList.Title, true);
                Web web = context.Web;
                context.Load(web, w => w.AvailableContentTypes);
                context.Load(existingList, l => l.ContentTypes, l => l.Views);
                context.ExecuteQuery();

                // Marking happens before new views are added, so the old visible views no longer
                // hold their original titles when AddViewsToList runs.
                List<string> viewsToDelete = this.GetViewsToDelete(listOperationType, context, existingList, siteListComponent, siteList);

                // Views are reloaded after renaming so AddViewsToList sees the current titles.
                ViewCollection viewCollection = existingList.Views;
                context.Load(viewCollection);
                context.ExecuteQuery();

                this.AddViewsToList(context, web, existingList, viewCollection, siteList, packageContext);

                // Reloaded again so the newly added views and the marked ones are all present for
                // the title lookup in DeleteViewsFromList.
                context.Load(viewCollection);
                context.ExecuteQuery();

                // Marked views are only removed after the new ones exist, so the list always keeps
                // at least the new views.
                this.DeleteViewsFromList(context, viewCollection, viewsToDelete);
            }
        }

        /// <summary>
        /// Returns the titles of views to delete, renaming each visible view first. Nothing is
        /// marked for updates unless DeleteExistingViews is set, or for newly created generic lists
        /// (template 100) unless RemoveDefaultComponents is set.
        /// </summary>
        private List<string> GetViewsToDelete(ListOperationType listOperationType, ClientContext context, List list, ComponentSiteLists siteListComponent, SiteList siteList)
        {
            // For existing lists the current views are kept unless the component asks to delete
            // them.
            if (listOperationType == ListOperationType.Update && siteListComponent.DeleteExistingViews == false)
            { return new List<string>(); }
            int templateTypeInt = siteList.GetTemplateTypeInt();
            // A new generic list keeps its default views unless default components are to be
            // removed; other new list types always have their visible views marked.
            if (listOperationType == ListOperationType.Create && templateTypeInt == 100 && siteListComponent.RemoveDefaultComponents == false)
            { return new List<string>(); }

            // By marking the views to delete, we avoid any issues throw whilst updating the views.
            List<string> viewsToDelete = new List<string>();
            // Walks from the last view to the first; e.g. with three views, indices 2, 1, 0 give
            // titles "View Marked For Deletion 2", "... 1", "... 0".
            for (int index = list.Views.Count - 1; index > -1; index--)
            {
                View view = list.Views[index];
                if (view.Hidden == false)
                {
                    // The index suffix keeps the marked titles distinct from each other.
                    view.Title = string.Format("View Marked For Deletion {0}", index);
                    view.Update();
                    context.ExecuteQuery();
                    viewsToDelete.Add(view.Title);
                }
            }

            return viewsToDelete;
        }

        /// <summary>
        /// Deletes the views whose titles were marked, queuing all deletions and sending them in
        /// one round trip.
        /// </summary>
        private void DeleteViewsFromList(ClientContext context, ViewCollection views, List<string> viewsToDelete)
        {
            if (viewsToDelete.Any() == false)
            { return; }

            foreach (string viewTitle in viewsToDelete)
            {
                // Titles are compared exactly; a marked title that is no longer present is
                // skipped.
                View viewToDelete = views.FirstOrDefault(v => v.Title.Equals(viewTitle));
                if (viewToDelete != null)
                {
                    // Hidden views are never deleted; finding one under a marked title throws
                    // instead.
                    if (viewToDelete.Hidden == true)
                    { throw new ProvisioningException("View marked for deletion '" + viewTitle + "' is hidden in library."); }
                    viewToDelete.DeleteObject();
                }
            }

            // Commits all queued deletions together.
            context.ExecuteQuery();
        }

        /// <summary>
        /// Points a created view at the list content type matching the definition's content type ID
        /// and copies its default-view flag. An absent or "0x" ID leaves the view unchanged.
        /// </summary>
        private void UpdateViewContentTypeProperties(SiteListView viewDefinition, Web web, List list, View createdView, SiteList siteList)
        {
            // "0x" on its own means no specific content type.
            if (viewDefinition.HasContentTypeId() == false || viewDefinition.ContentTypeID.Equals("0x", StringComparison.OrdinalIgnoreCase))
            { return; }

            ContentTypeId foundContentTypeId = null;
            if (viewDefinition.ContentTypeID.Equals("0x012001", StringComparison.OrdinalIgnoreCase))
            {
                // This one ID is matched exactly against the site's available content types
                // instead of through the list bindings.
                ContentType foundContentType = web.AvailableContentTypes.FirstOrDefault(ct => ct.Id.StringValue.Equals(viewDefinition.ContentTypeID, StringComparison.OrdinalIgnoreCase));
                if (foundContentType != null) { foundContentTypeId = foundContentType.Id; }
            }
            else
            {
                // Picks the longest binding ID that prefixes the view's ID, e.g. view 0x0101009A01
                // with bindings 0x0101 and 0x0101009A selects 0x0101009A.
                ContentTypeBinding parentContentTypeId = siteList.ContentTypeBindings.Where(ctb => viewDefinition.ContentTypeID.StartsWith(ctb.ContentTypeID, StringComparison.OrdinalIgnoreCase)).OrderByDescending(ctb => ctb.ContentTypeID.Length).FirstOrDefault();
                if (parentContentTypeId == null)
                { throw new ProvisioningException("Failed to find parent content type for content type id '" + viewDefinition.ContentTypeID + "'."); }
                // The list copy of a bound type has "00" plus a suffix appended to the binding ID;
                // the shortest such ID is the direct list copy.
                ContentType foundContentType = list.ContentTypes.Where(ct => ct.Id.StringValue.StartsWith(parentContentTypeId.ContentTypeID + "00")).OrderBy(c => c.Id.StringValue.Length).FirstOrDefault();
                if (foundContentType != null) { foundContentTypeId = foundContentType.Id; }
            }

            // When no matching content type is found the view is left without a content type,
            // without an error.
            if (foundContentTypeId != null)
            {
                createdView.ContentTypeId = foundContentTypeId;
                createdView.DefaultViewForContentType = viewDefinition.DefaultViewForContentType;
            }
        }

        /// <summary>
        /// Removes the list's original first content type captured earlier, but only when no
        /// binding names its root ID and more than one list content type still descends from that
        /// root.
        /// </summary>
        protected void DeleteContentTypeFromList(ListOperationType listOperationType, string siteUrl, ComponentSiteLists siteListComponent, SiteList siteList, ContentType contentTypeToDelete)
        {
            if (siteList.ContentTypeBindings.Any() == false)
            { return; }

            int templateTypeInt = siteList.GetTemplateTypeInt();
            // Mirrors the view rules: new generic lists keep defaults unless
            // RemoveDefaultComponents, and existing lists keep the content type unless
            // DeleteExistingDocumentContentType.
            if (listOperationType == ListOperationType.Create && templateTypeInt == 100 && siteListComponent.RemoveDefaultComponents == false)
            { return; }
            if (listOperationType == ListOperationType.Update && siteListComponent.DeleteExistingDocumentContentType == false)
            { return; }

            // Relies on GetContentTypeToDeleteFromList having checked that the ID contains "00" at
            // index 1 or later, e.g. "0x010100AB" gives "0x0101".
            string rootContentTypeId = contentTypeToDelete.StringId.Substring(0, contentTypeToDelete.StringId.IndexOf("00"));

            using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
            {
                List existingList = LoadListByTitleWithRetry(context, siteList.Title, true);
                context.Load(existingList, l => l.ContentTypes);
                context.ExecuteQuery();

                // The list is reloaded in a new context and the content type found by its exact
                // name, since the captured object belongs to a disposed context.
                ContentType existingContentType = existingList.ContentTypes.FirstOrDefault(ct => ct.Name.Equals(contentTypeToDelete.Name));
                if (existingContentType == null)
                { return; }

                // A binding for exactly the root ID means the package wants that content type
                // kept.
                ContentTypeBinding foundContentTypeBinding = siteList.ContentTypeBindings.FirstOrDefault(ctb => ctb.ContentTypeID.Equals(rootContentTypeId, StringComparison.OrdinalIgnoreCase));
                // Counts list content types under root plus "00", e.g. the original document type
                // and a newly added custom document type both starting with 0x010100 give 2.
                int numberOfChildTypes = existingList.ContentTypes.Count(ct => IsChildContentType(ct, rootContentTypeId + "00"));
                // Requiring more than one child ensures a replacement of the same root remains
                // after the deletion.
                if (foundContentTypeBinding == null && numberOfChildTypes > 1)
                {
                    existingContentType.DeleteObject();
                    context.ExecuteQuery();
                }
            }
        }

        /// <summary>
        /// Makes the first binding flagged IsDefault the list's default content type, matched by ID
        /// prefix; without such a binding the list is unchanged.
        /// </summary>
        protected void EnsureDefaultContentType(string siteUrl, ComponentSiteLists siteListComponent, SiteList siteList)
        {
            using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
            {
                List existingList = this.LoadListByTitleWithRetry(context, siteList.Title, true);
                context.Load(existingList, l => l.ContentTypes);
                context.ExecuteQuery();

                // Only the first default binding is used if several are flagged.
                ContentTypeBinding defaultContentTypeBinding = siteList.ContentTypeBindings.FirstOrDefault(ctb => ctb.IsDefault == true);
                if (defaultContentTypeBinding != null)
                {
                    // The list copy of the bound type starts with the binding ID, so a prefix
                    // match is used; no match throws.
                    ContentType matchingCreateMoreContentType = existingList.ContentTypes.FirstOrDefault(ct => ct.Id.StringValue.StartsWith(defaultContentTypeBinding.ContentTypeID, StringComparison.OrdinalIgnoreCase));
                    if (matchingCreateMoreContentType == null)
                    { throw new ProvisioningException("Failed to find library content type starting with '" + defaultContentTypeBinding.ContentTypeID + "'."); }
                    SetDefaultContentType(existingList, matchingCreateMoreContentType.Id);
                }
            }
        }

        /// <summary>
        /// True for the given ID itself and any ID that extends it, ignoring case.
        /// </summary>
        private bool IsChildContentType(ContentType contentType, string contentTypeId)
        { return contentType.Id.StringValue.StartsWith(contentTypeId, StringComparison.OrdinalIgnoreCase); }

        /// <summary>
        /// Builds the content type folder path under the site collection root web and always
        /// returns true.
        /// </summary>
        protected bool TryGetCtsFolderServerRelativePath(ClientContext context, out string ctsFolderRelativePath)
        {
            Web rootWeb = context.Site.RootWeb;
            context.Load(rootWeb, rw => rw.ServerRelativePath);
            context.ExecuteQuery();
            // Decoded path with any trailing slash removed, e.g. "/sites/a/" gives "/sites/a/_cts"
            // and "/" gives "/_cts".
            ctsFolderRelativePath = rootWeb.ServerRelativePath.DecodedUrl.TrimEnd('/') + "/_cts";
           return true;
        }

        /// <summary>
        /// Creates a subsite under the parent web with the package's URL segment, title, template
        /// and language, then sets shared navigation unless the parent is a no-script site.
        /// Navigation failures are logged and skipped; all other failures are rethrown with the
        /// parent's template for diagnostics.
        /// </summary>
        protected void CreateSiteBase(bool isOffice365, string parent_SiteUrl, GenericSite genericSite, bool inheritPermissions, bool inheritNavigation, PackageContext packageContext)
        {
            // Logs the target URL before any server call so the attempt is recorded even if the
            // parent can't be reached.
            packageContext.DiagnosticsAppendLineIndented(System.Reflection.MethodBase.GetCurrentMethod().Name + "(genericSite.Url='" + genericSite.Url + "')");

            // Can happen if the 'parent' site is not found
            string parent_Web_WebTemplate = "unknown";

            // The parent template stays "unknown" in the error message if the parent web fails to
            // load.
            try
            {
                using (ClientContext context = _clientContextFactory.CreateClient(parent_SiteUrl))
                {
                    Web parent_Web = context.Web;
                    context.Load(parent_Web, pw => pw.Url, pw => pw.WebTemplate);
                    context.ExecuteQuery();

                    // Stored early so the error messages below can report it.
                    parent_Web_WebTemplate = parent_Web.WebTemplate;

                    // The team site creation timers create a hub-site associated site when a team site is created.  
                    // This needs the hub site (and the new team site) to have share permissions.
                    if (isOffice365)
                    {
                        // On Office 365, a Teams or communication parent forces unique permissions
                        // whatever the caller asked for.
                        if (SharePointHelper.IsMicrosoftTeamsSite(parent_Web_WebTemplate) || SharePointHelper.IsCommunicationsSite(parent_Web_WebTemplate))
                        { inheritPermissions = false; }
                    }

                    // Checked on the parent web before creation; the result decides whether the
                    // navigation step runs.
                    bool isNoScriptSite = IsNoScriptSite(context, parent_Web, isOffice365);

                    // UseSamePermissionsAsParentSite comes from the possibly overridden
                    // inheritPermissions value.
                    WebCreationInformation webCreationInformation = new WebCreationInformation
                    {
                        Url = genericSite.UrlSegment,
                        Title = genericSite.Title,
                        Description = genericSite.Description,
                        UseSamePermissionsAsParentSite = inheritPermissions,
                        WebTemplate = genericSite.BaseSiteTemplate,
                        Language = genericSite.Language
                    };

                    // The new web is created in its own round trip before navigation is touched.
                    Web newWeb = parent_Web.Webs.Add(webCreationInformation);
                    context.ExecuteQuery();


                    // No-script sites skip the navigation update entirely rather than attempt a
                    // blocked change.
                    if (isNoScriptSite == false)
                    {
                        try
                        {
                            // Navigation - Inherit navigation from parent web.
                            // Unfortunately some site templates create the blank site with the navigation not match the requested package, so we need to set it:
                            //   e.g. You create a Modern Team Site, with "Navigation: Show subsites: Off", it ends up with "Navigation: Show subsites: On".
                            newWeb.Navigation.UseShared = inheritNavigation;
                            newWeb.Update();
                            context.ExecuteQuery();
                        }
                        catch (Exception innerEx)
                        {
                            // This fails when the parent web is of type STS#3 and we are expecting STS#0....this caues issues for office 365 -> sharepoint 2013 on-prem migrations!!!!!
                            packageContext.DiagnosticsAppendLineIndented(string.Format(@"{0}) failed to set the newWeb.Navigation.UseShared property to {1}. Setting skipped. ParentWeb_WebTemplate:'{2}'. {3}", System.Reflection.MethodBase.GetCurrentMethod().Name, inheritNavigation, parent_Web_WebTemplate, innerEx.Message));
                        }
                    }
 
                }
            }
            catch (Exception ex)
            { throw new ProvisioningException(System.Reflection.MethodBase.GetCurrentMethod().Name + "(genericSite.Url:'" + genericSite.Url + "') failed. ParentWeb_WebTemplate:'" + parent_Web_WebTemplate + "'. " + ex.Message, ex); }
        }
     
        /// <summary>
        /// Restores permission inheritance on a web that has unique role assignments; a web already
        /// inheriting is left alone, and failures are rethrown with the site URL.
        /// </summary>
        protected void ReinheritSitePermissions(string siteUrl, PackageContext packageContext)
        {
            try
            {
                packageContext.DiagnosticsAppendLineIndented(System.Reflection.MethodBase.GetCurrentMethod().Name + "(siteUrl='" + siteUrl + "')");

                using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
                {
                    Web web = context.Web;
                    context.Load(web, w => w.HasUniqueRoleAssignments);
                    context.ExecuteQuery();
                    // Resetting is only requested when permissions are unique, avoiding a needless
                    // write on inheriting webs.
                    if (web.HasUniqueRoleAssignments == true)
                    {
                        web.ResetRoleInheritance();
                        context.ExecuteQuery();
                    }
                }
            }
            catch (Exception ex)
            { throw new ProvisioningException(System.Reflection.MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "') failed. " + ex.Message, ex); }
        }
    }
}
