using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Taxonomy;
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Components;
using RallaVik.DMF.PnpCore.Domain.Csom;
using RallaVik.DMF.PnpCore.Domain.MV;
using RallaVik.DMF.PnpCore.Domain.PnP;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using ContentType = Microsoft.SharePoint.Client.ContentType;
using TermGroup = Microsoft.SharePoint.Client.Taxonomy.TermGroup;
using TermSet = Microsoft.SharePoint.Client.Taxonomy.TermSet;

namespace RallaVik.DMF.PnpCore.Helpers
{
    public partial class CsomHelper
    {
        #region Site collection reads

        /// <summary>The site columns available on the web (its own and those of the webs above it).</summary>
        internal List<CsomField> GetFields(string siteUrl, BaseContext context)
        {
            try
            {
                using (ClientContext clientContext = _clientContextFactory.CreateClient(siteUrl))
                {
                    FieldCollection fields = clientContext.Web.AvailableFields;
                    clientContext.Load(fields);
                    clientContext.ExecuteQuery();
                    context?.DiagnosticsAppendLineIndented(MethodBase.GetCurrentMethod().Name + "(siteUrl='" + siteUrl + "'):Loaded:" + fields.Count);
                    return fields.ToList().Select(field => new CsomField(field)).ToList();
                }
            }
            catch (Exception exception)
            {
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "') failed. " + exception.Message, exception);
            }
        }

        internal List<CsomCalculatedField> GetCalculatedFields(string siteUrl, BaseContext context)
        {
            try
            {
                using (ClientContext clientContext = _clientContextFactory.CreateClient(siteUrl))
                {
                    FieldCollection fields = clientContext.Web.AvailableFields;
                    clientContext.Load(fields);
                    clientContext.ExecuteQuery();
                    List<FieldCalculated> calculatedFields = fields.ToList().Where(field => field.TypeAsString == "Calculated").Select(field => clientContext.CastTo<FieldCalculated>(field)).ToList();
                    calculatedFields.ForEach(field => clientContext.Load(field));
                    clientContext.ExecuteQuery();
                    context?.DiagnosticsAppendLineIndented(MethodBase.GetCurrentMethod().Name + "(siteUrl='" + siteUrl + "'):Loaded:" + calculatedFields.Count);
                    return calculatedFields.Select(field => new CsomCalculatedField(field)).ToList();
                }
            }
            catch (Exception exception)
            {
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "') failed. " + exception.Message, exception);
            }
        }

        internal List<CsomContentType> GetAvailableContentTypes(string siteUrl)
        {
            try
            {
                using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
                {
                    ContentTypeCollection contentTypes = context.Web.AvailableContentTypes;
                    context.Load(contentTypes);
                    context.ExecuteQuery();
                    return contentTypes.ToList().Select(contentType => new CsomContentType(contentType)).ToList();
                }
            }
            catch (Exception exception)
            {
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "') failed. " + exception.Message, exception);
            }
        }

        /// <summary>The list templates uploaded to the site collection's list template gallery.</summary>
        internal List<CsomListTemplate> GetCustomListTemplates(string siteCollectionUrl)
        {
            try
            {
                using (ClientContext context = _clientContextFactory.CreateClient(siteCollectionUrl))
                {
                    ListTemplateCollection listTemplates = context.Site.GetCustomListTemplates(context.Web);
                    context.Load(listTemplates);
                    context.ExecuteQuery();
                    return listTemplates.ToList().Select(listTemplate => new CsomListTemplate(listTemplate)).ToList();
                }
            }
            catch (Exception exception)
            {
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(siteCollectionUrl:'" + siteCollectionUrl + "') failed. " + exception.Message, exception);
            }
        }

        internal List<CsomFeature> GetSiteCollectionFeatures(string siteCollectionUrl)
        {
            try
            {
                using (ClientContext context = _clientContextFactory.CreateClient(siteCollectionUrl))
                {
                    FeatureCollection features = context.Site.Features;
                    context.Load(features);
                    context.ExecuteQuery();
                    return features.ToList().Select(feature => new CsomFeature(feature)).ToList();
                }
            }
            catch (Exception exception)
            {
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(siteCollectionUrl:'" + siteCollectionUrl + "') failed. " + exception.Message, exception);
            }
        }

        /// <summary>
        /// Loads the root web's lists; a site collection that was only just created may not answer
        /// yet, and then this throws.
        /// </summary>
        internal void ValidateSiteCollectionListsCanBeLoaded(string siteCollectionUrl, PackageContext packageContext)
        {
            try
            {
                using (ClientContext context = _clientContextFactory.CreateClient(siteCollectionUrl))
                {
                    ListCollection lists = context.Site.RootWeb.Lists;
                    context.Load(lists, ls => ls.Include(l => l.Title));
                    context.ExecuteQuery();
                    packageContext.DiagnosticsAppendLineIndented(MethodBase.GetCurrentMethod().Name + "(siteCollectionUrl='" + siteCollectionUrl + "'):Lists:" + lists.Count);
                }
            }
            catch (Exception exception)
            {
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(siteCollectionUrl:'" + siteCollectionUrl + "') failed. " + exception.Message, exception);
            }
        }

        /// <summary>
        /// Finds the term with the label in the term group's term sets (the site collection's group
        /// or the tenant group of that name); it must match exactly one term.
        /// </summary>
        internal Term FindTerm(string url, SiteColumnTermGroup siteColumnTermGroup, string termName)
        {
            try
            {
                using (ClientContext context = _clientContextFactory.CreateClient(url))
                {
                    TermStore termStore = TaxonomySession.GetTaxonomySession(context).GetDefaultSiteCollectionTermStore();
                    TermGroupCollection termGroups = termStore.Groups;
                    context.Load(termGroups, groups => groups.Include(g => g.Name, g => g.TermSets));
                    TermGroup termGroup = siteColumnTermGroup.IsSiteCollectionTermGroup ? termStore.GetSiteCollectionGroup(context.Site, false) : null;
                    context.ExecuteQuery();

                    termGroup = termGroup ?? termGroups.FirstOrDefault(g => g.Name.Equals(siteColumnTermGroup.Name, StringComparison.OrdinalIgnoreCase));
                    if (termGroup == null || termGroup.ServerObjectIsNull == true)
                    { throw new ProvisioningException("Failed to find the term group with name of '" + siteColumnTermGroup.Name + "'."); }

                    List<Term> matchingTerms = new List<Term>();
                    foreach (SiteColumnTermSet siteColumnTermSet in siteColumnTermGroup.GetTermSets())
                    {
                        TermSet termSet = termGroup.TermSets.FirstOrDefault(ts => ts.Name.Equals(siteColumnTermSet.Name, StringComparison.OrdinalIgnoreCase))
                            ?? throw new ProvisioningException("Failed to find the term set with name of '" + siteColumnTermSet.Name + "'.");
                        TermCollection terms = termSet.GetTerms(new LabelMatchInformation(context) { TermLabel = termName, DefaultLabelOnly = false, StringMatchOption = StringMatchOption.ExactMatch, ResultCollectionSize = 20, TrimUnavailable = true });
                        context.Load(terms);
                        context.ExecuteQuery();
                        matchingTerms.AddRange(terms);
                    }

                    if (matchingTerms.Count != 1)
                    { throw new ProvisioningException(string.Format("Found {0} matching terms for the term '{1}', where exactly one is needed.", matchingTerms.Count, termName)); }
                    return matchingTerms[0];
                }
            }
            catch (Exception exception)
            {
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(url:'" + url + "',termName:'" + termName + "') failed. " + exception.Message, exception);
            }
        }

        /// <summary>
        /// Removes the empty field reference (FieldRef Name="") from the schema of each calculated
        /// site column, and records what was done.
        /// </summary>
        internal void FixCalculatedSiteColumns(List<CsomCalculatedField> calculatedSiteColumnsToFix, string rootSiteUrl, out string exportLog, BaseContext context)
        {
            StringBuilder log = new StringBuilder();
            try
            {
                using (ClientContext clientContext = _clientContextFactory.CreateClient(rootSiteUrl))
                {
                    FieldCollection fields = clientContext.Web.Fields;
                    foreach (CsomCalculatedField calculatedSiteColumn in calculatedSiteColumnsToFix)
                    {
                        Field field = fields.GetById(calculatedSiteColumn.Id);
                        clientContext.Load(field, f => f.SchemaXml);
                        clientContext.ExecuteQuery();
                        field.SchemaXml = Regex.Replace(field.SchemaXml, @"<FieldRefs>\s*<FieldRef Name="""" />\s*</FieldRefs>", string.Empty, RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(500));
                        field.Update();
                        clientContext.ExecuteQuery();
                        log.AppendLine("  Fixed Calculated Site Column: " + calculatedSiteColumn.ToStringForLogging());
                    }
                }
            }
            catch (Exception exception)
            {
                context?.DiagnosticsAppendLineIndented(MethodBase.GetCurrentMethod().Name + "(rootSiteUrl:'" + rootSiteUrl + "') failed. " + exception.Message);
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(rootSiteUrl:'" + rootSiteUrl + "') failed. " + exception.Message, exception);
            }
            finally
            {
                exportLog = log.ToString();
            }
        }

        #endregion

        #region List contents

        /// <summary>Uploads the content tree (folders, document sets, files) into the library.</summary>
        internal void AddContentToLibrary(string siteUrl, GenericSiteList siteList, SiteListContents content, PackageContext packageContext)
        {
            using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
            {
                List list = LoadListByTitleWithRetry(context, siteList.Title, true);
                Folder rootFolder = list.RootFolder;
                ContentTypeCollection contentTypes = list.ContentTypes;
                context.Load(rootFolder);
                context.Load(contentTypes);
                context.ExecuteQuery();

                List<ContentType> documentSetContentTypes = contentTypes.ToList().Where(ct => ct.StringId.StartsWith("0x0120D520", StringComparison.OrdinalIgnoreCase)).ToList();
                AddContentToLibraryFolder(context, rootFolder, content, documentSetContentTypes, content.Overwrite, packageContext);
            }
        }

        #endregion

        #region List columns and content types

        /// <summary>Adds the named site columns to the named list content types.</summary>
        internal void UpdateListAddColumns(string siteUrl, GenericSiteList siteList, ComponentSiteListsContentTypesAddColumns component, PackageContext packageContext)
        {
            UpdateListContentTypes(siteUrl, siteList, component.ContentTypes, (context, list, availableFields, contentType, column) =>
            {
                if (contentType.FieldLinks.Any(link => link.Name.Equals(column.Name, StringComparison.OrdinalIgnoreCase)))
                { return; }
                Field siteField = availableFields.FirstOrDefault(f => f.InternalName.Equals(column.Name, StringComparison.OrdinalIgnoreCase))
                    ?? throw new ProvisioningException("The site column '" + column.Name + "' is not present in the site collection.");
                Field listField = list.Fields.Add(siteField);
                contentType.FieldLinks.Add(new FieldLinkCreationInformation { Field = listField });
                packageContext.DiagnosticsAppendLineIndented(MethodBase.GetCurrentMethod().Name + ":AddedColumn:'" + contentType.Name + "':" + column.Name);
            });
        }

        internal void UpdateListRequiredColumns(string siteUrl, GenericSiteList siteList, List<ComponentSiteListsContentTypesRequiredColumns> components)
        {
            foreach (ComponentSiteListsContentTypesRequiredColumns component in components)
            {
                UpdateListContentTypes(siteUrl, siteList, component.ContentTypes, (context, list, availableFields, contentType, column) =>
                {
                    GetFieldLink(contentType, column.Name).Required = true;
                });
            }
        }

        /// <summary>
        /// Hides the named columns of the list content types; a read-only content type is made
        /// editable first when the component asks for it. A relaxed component only logs failures.
        /// </summary>
        internal void UpdateListHideColumns(string siteUrl, GenericSiteList siteList, List<ComponentSiteListsContentTypesHideColumns> components, PackageContext packageContext)
        {
            foreach (ComponentSiteListsContentTypesHideColumns component in components)
            {
                try
                {
                    UpdateListContentTypes(siteUrl, siteList, component.ContentTypes, (context, list, availableFields, contentType, column) =>
                    {
                        if (contentType.ReadOnly && component.MakeReadOnlyContentTypesEditable)
                        { contentType.ReadOnly = false; }
                        GetFieldLink(contentType, column.Name).Hidden = true;
                    });
                }
                catch (Exception ex) when (component.ProcessingType == ProcessingType.Relaxed)
                {
                    packageContext.DiagnosticsAppendLineIndented(MethodBase.GetCurrentMethod().Name + " error:RelaxedProcessing:SkippedHideColumns:" + component.Key + ":" + ex.Message);
                }
            }
        }

        /// <summary>
        /// Applies the list's additional settings: enterprise keywords, content type document
        /// templates, column order and repairs, and column indexes.
        /// </summary>
        internal void UpdateListAdditionalSettings(string siteUrl, GenericSiteList siteList, ComponentSiteListsAdditionalSettings component, string payloadSourceDirectory, PackageContext packageContext)
        {
            SiteListAdditionalSettings settings = component.AdditionalSettings ?? new SiteListAdditionalSettings();
            using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
            {
                List list = LoadListByTitleWithRetry(context, siteList.Title, true);
                FieldCollection availableFields = context.Web.AvailableFields;
                context.Load(availableFields);
                context.Load(list, l => l.Fields, l => l.ContentTypes, l => l.RootFolder);
                context.ExecuteQuery();

                if (settings.EnterpriseKeywords.Enabled)
                {
                    Field keywordsField = list.Fields.FirstOrDefault(f => f.InternalName == "TaxKeyword")
                        ?? list.Fields.Add(availableFields.FirstOrDefault(f => f.InternalName == "TaxKeyword") ?? throw new ProvisioningException("The 'Enterprise Keywords' site column is not present in the site collection."));
                    IEnumerable<ContentType> keywordContentTypes = settings.EnterpriseKeywords.ApplyToSpecificContentTypes
                        ? settings.EnterpriseKeywords.ContentTypes.Select(ct => GetListContentType(list, ct.Name))
                        : list.ContentTypes.ToList();
                    foreach (ContentType contentType in keywordContentTypes.Where(ct => ct.FieldLinks.Any(link => link.Id == keywordsField.Id) == false))
                    {
                        contentType.FieldLinks.Add(new FieldLinkCreationInformation { Field = keywordsField });
                        contentType.Update(false);
                    }
                    context.ExecuteQuery();
                }

                foreach (SiteListContentType contentTypeSettings in settings.ContentTypes.ContentTypes)
                {
                    ContentType contentType = GetListContentType(list, contentTypeSettings.Name);
                    if (contentTypeSettings.HasDocumentTemplateSetting())
                    {
                        Folder contentTypeFolder = list.RootFolder.Folders.Add("Forms").Folders.Add(contentType.Name);
                        if (TryUploadPayloadFile(contentTypeFolder, payloadSourceDirectory, contentTypeSettings.DocumentTemplate, out SiteListContentFile documentTemplateFile))
                        {
                            contentType.DocumentTemplate = documentTemplateFile.NamePlusExtension;
                            contentType.Update(false);
                            context.ExecuteQuery();
                        }
                    }
                    if (contentTypeSettings.Has_ColumnOrder())
                    { UpdateSiteListAdditionalSettingsReOrderColumns(context, contentTypeSettings.ColumnOrder.Columns, contentType); }
                    if (contentTypeSettings.HasRepairColumns())
                    { UpdateSiteListAdditionalSettingsRepairColumns(siteUrl, siteList, context, contentTypeSettings.RepairColumns.Columns, contentType, packageContext); }
                }

                foreach (SiteListAdditionalSettingsIndexSiteListColumn indexColumn in settings.SiteListColumns.Index.SiteListColumn)
                {
                    Field field = list.Fields.FirstOrDefault(f => f.InternalName.ToUpper() == indexColumn.Name_HashCode)
                        ?? throw new ProvisioningException("The list column '" + indexColumn.Name + "' to index is not present in the list '" + siteList.Title + "'.");
                    field.Indexed = true;
                    field.Update();
                }
                context.ExecuteQuery();
            }
        }

        internal void UpdateListCalculatedColumns(string siteUrl, GenericSiteList siteList, ComponentSiteListsCalculatedColumns component, PackageContext packageContext)
        {
            UpdateListFields(siteUrl, siteList, component.Columns?.Select(column => column.Name), (context, field, index) =>
            {
                FieldCalculated calculated = context.CastTo<FieldCalculated>(field);
                calculated.Formula = component.Columns[index].Formula;
                calculated.Update();
                packageContext.DiagnosticsAppendLineIndented(MethodBase.GetCurrentMethod().Name + ":Formula:" + field.InternalName);
            });
        }

        internal void UpdateListColumnDefaultValues(string siteUrl, GenericSiteList siteList, ComponentSiteListsColumnDefaultValues component, PackageContext packageContext)
        {
            UpdateListFields(siteUrl, siteList, component.Columns?.Select(column => column.Name), (context, field, index) =>
            {
                field.DefaultValue = component.Columns[index].DefaultValue;
                field.Update();
                packageContext.DiagnosticsAppendLineIndented(MethodBase.GetCurrentMethod().Name + ":DefaultValue:" + field.InternalName);
            });
        }

        /// <summary>Sets the document templates of the site content types.</summary>
        internal void UpdateContentTypesAdditionalSettings(string rootWebUrl, ComponentSiteContentTypesAdditionalSettings component, string payloadSourceDirectory)
        {
            using (ClientContext context = _clientContextFactory.CreateClient(rootWebUrl))
            {
                ContentTypeCollection contentTypes = context.Web.ContentTypes;
                context.Load(contentTypes);
                context.ExecuteQuery();
                foreach (SiteContentType contentTypeDef in (component.AdditionalSettings?.ContentTypes ?? new List<SiteContentType>()).Where(ct => ct.HasDocumentTemplateSetting()))
                {
                    ContentType contentType = contentTypes.FirstOrDefault(ct => ct.Name.Equals(contentTypeDef.Name, StringComparison.OrdinalIgnoreCase))
                        ?? throw new ProvisioningException("The content type '" + contentTypeDef.Name + "' is not present in the site collection.");
                    TryGetCtsFolderServerRelativePath(context, out string ctsFolderServerRelativePath);
                    UpdateContentTypeDocumentTemplate(context, contentType, ctsFolderServerRelativePath, contentTypeDef, payloadSourceDirectory);
                }
            }
        }

        /// <summary>
        /// Runs the change for every column of every named list content type, then saves each
        /// content type (without pushing to children).
        /// </summary>
        private void UpdateListContentTypes(string siteUrl, GenericSiteList siteList, List<SiteListContentType> contentTypes, Action<ClientContext, List, FieldCollection, ContentType, SiteListContentTypeColumn> change)
        {
            if (contentTypes == null || contentTypes.Any() == false)
            { return; }
            using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
            {
                List list = LoadListByTitleWithRetry(context, siteList.Title, true);
                FieldCollection availableFields = context.Web.AvailableFields;
                context.Load(availableFields);
                context.Load(list, l => l.Fields, l => l.ContentTypes);
                context.ExecuteQuery();
                foreach (SiteListContentType contentTypeDef in contentTypes)
                {
                    ContentType contentType = GetListContentType(list, contentTypeDef.Name);
                    context.Load(contentType.FieldLinks);
                    context.ExecuteQuery();
                    foreach (SiteListContentTypeColumn column in contentTypeDef.Columns.Where(c => c.HasName()))
                    { change(context, list, availableFields, contentType, column); }
                    contentType.Update(false);
                    context.ExecuteQuery();
                }
            }
        }

        /// <summary>Runs the change for each named list column (by internal name) and saves the list.</summary>
        private void UpdateListFields(string siteUrl, GenericSiteList siteList, IEnumerable<string> columnNames, Action<ClientContext, Field, int> change)
        {
            List<string> names = columnNames?.ToList() ?? new List<string>();
            if (names.Any() == false)
            { return; }
            using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
            {
                List list = LoadListByTitleWithRetry(context, siteList.Title, true);
                context.Load(list, l => l.Fields);
                context.ExecuteQuery();
                for (int index = 0; index < names.Count; index++)
                {
                    Field field = list.Fields.FirstOrDefault(f => f.InternalName.Equals(names[index], StringComparison.OrdinalIgnoreCase))
                        ?? throw new ProvisioningException("The column '" + names[index] + "' is not present in the list '" + siteList.Title + "'.");
                    change(context, field, index);
                }
                context.ExecuteQuery();
            }
        }

        private static ContentType GetListContentType(List list, string name)
        {
            return list.ContentTypes.FirstOrDefault(ct => ct.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
                ?? throw new ProvisioningException("The content type '" + name + "' is not present in the list '" + list.Title + "'.");
        }

        private static FieldLink GetFieldLink(ContentType contentType, string name)
        {
            return contentType.FieldLinks.FirstOrDefault(link => link.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
                ?? throw new ProvisioningException("The column '" + name + "' is not part of the content type '" + contentType.Name + "'.");
        }

        #endregion
    }
}
