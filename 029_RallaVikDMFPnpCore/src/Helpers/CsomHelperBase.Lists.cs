using Microsoft.SharePoint.Client;
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Components;
using RallaVik.DMF.PnpCore.Domain.Csom;
using RallaVik.DMF.PnpCore.Domain.MV;
using RallaVik.DMF.PnpCore.Domain.PnP;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using File = Microsoft.SharePoint.Client.File;
using SiteList = RallaVik.DMF.PnpCore.Domain.PnP.SiteList;

namespace RallaVik.DMF.PnpCore.Helpers
{
    public partial class CsomHelperBase
    {
        protected List<CsomListBase> LoadLists(string siteUrl)
        {
            using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
            {
                ListCollection lists = context.Web.Lists;
                context.Load(lists, ls => ls.Include(l => l.BaseTemplate, l => l.BaseType, l => l.Description, l => l.DocumentTemplateUrl, l => l.Hidden, l => l.Id, l => l.IsApplicationList, l => l.ParentWebUrl, l => l.SchemaXml, l => l.Title));
                context.ExecuteQuery();
                return lists.ToList().Select(list => new CsomListBase(list)).ToList();
            }
        }

        /// <summary>
        /// Adds the site columns the list definition refers to and sets their Hidden, Required and
        /// display name as defined; a site column missing from the site collection stops the run.
        /// </summary>
        protected void UpdateListFieldRefs(string siteUrl, ComponentSiteLists siteListComponent, SiteList siteList, PackageContext packageContext)
        {
            if (siteList.FieldRefs.Any() == false)
            { return; }

            using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
            {
                List existingList = LoadListByTitleWithRetry(context, siteList.Title, true);
                FieldCollection availableFields = context.Web.AvailableFields;
                context.Load(availableFields);
                context.Load(existingList, l => l.Fields);
                context.ExecuteQuery();

                foreach (SiteListFieldRef fieldRef in siteList.FieldRefs)
                {
                    Guid fieldId = fieldRef.GetId();
                    Field listField = existingList.Fields.FirstOrDefault(f => f.Id == fieldId);
                    if (listField == null)
                    {
                        Field siteField = availableFields.FirstOrDefault(f => f.Id == fieldId)
                            ?? throw new ProvisioningException("Site column with '" + fieldRef.ID + "' id ('" + fieldRef.Name + "') is not present in the site collection.");
                        listField = existingList.Fields.Add(siteField);
                        packageContext.DiagnosticsAppendLineIndented(System.Reflection.MethodBase.GetCurrentMethod().Name + "(listTitle='" + siteList.Title + "'):AddedField:" + fieldRef.Name);
                    }

                    listField.Hidden = fieldRef.Hidden;
                    listField.Required = fieldRef.Required;
                    if (fieldRef.HasDisplayName())
                    { listField.Title = fieldRef.DisplayName; }
                    listField.Update();
                }

                context.ExecuteQuery();
            }
        }

        /// <summary>
        /// Uploads the named payload file into the folder (replacing one of the same name). A blank
        /// name uploads nothing; a named file missing from the payload folder throws.
        /// </summary>
        protected bool TryUploadPayloadFile(Folder folder, string payloadSourceDirectory, string fileName, out SiteListContentFile uploadedFile)
        {
            uploadedFile = null;
            if (string.IsNullOrWhiteSpace(fileName))
            { return false; }

            FileInfo fileInfo = new FileInfo(Path.Combine(payloadSourceDirectory, fileName));
            if (fileInfo.Exists == false)
            { throw new ProvisioningException("The payload file '" + fileInfo.FullName + "' does not exist."); }

            uploadedFile = new SiteListContentFile(fileInfo);
            using (FileStream fs = fileInfo.OpenRead())
            {
                File file = folder.Files.Add(new FileCreationInformation { ContentStream = fs, Url = uploadedFile.NamePlusExtension, Overwrite = true });
                folder.Context.Load(file);
                folder.Context.ExecuteQuery();
            }
            return true;
        }

        /// <summary>
        /// Makes the content type the list's default by putting it first in the new-button order.
        /// </summary>
        protected void SetDefaultContentType(List list, ContentTypeId contentTypeId)
        {
            Folder rootFolder = list.RootFolder;
            list.Context.Load(rootFolder, f => f.ContentTypeOrder);
            list.Context.ExecuteQuery();

            List<ContentTypeId> contentTypeOrder = rootFolder.ContentTypeOrder.Where(id => id.StringValue.Equals(contentTypeId.StringValue, StringComparison.OrdinalIgnoreCase) == false).ToList();
            contentTypeOrder.Insert(0, contentTypeId);
            rootFolder.UniqueContentTypeOrder = contentTypeOrder;
            rootFolder.Update();
            list.Context.ExecuteQuery();
        }

        /// <summary>
        /// Adds the list definition's views, with the view fields the list has, its query, row
        /// limit and content type.
        /// </summary>
        private void AddViewsToList(ClientContext context, Web web, List list, ViewCollection viewCollection, SiteList siteList, PackageContext packageContext)
        {
            FieldCollection listFields = list.Fields;
            context.Load(listFields);
            context.ExecuteQuery();

            foreach (SiteListView viewDefinition in siteList.ListViews)
            {
                SiteListViewInner inner = viewDefinition.GetInnerViewProperties();
                ViewCreationInformation viewCreationInformation = new ViewCreationInformation
                {
                    Title = viewDefinition.DisplayName,
                    Query = inner.Query == null ? null : inner.GetQueryUnstandarisedXml(),
                    RowLimit = inner.RowLimit?.GetValue() ?? 30,
                    Paged = inner.RowLimit?.Paged ?? true,
                    SetAsDefaultView = viewDefinition.IsDefaultView,
                    ViewFields = inner.ViewFieldsFiltered(listFields, packageContext, viewDefinition.DisplayName),
                    ViewTypeKind = viewDefinition.ViewType
                };

                View createdView = viewCollection.Add(viewCreationInformation);
                createdView.Scope = viewDefinition.ViewScope;
                createdView.MobileView = viewDefinition.IsMobileView;
                createdView.MobileDefaultView = viewDefinition.IsMobileDefaultView;
                if (string.IsNullOrWhiteSpace(inner.JSLink) == false)
                { createdView.JSLink = inner.JSLink; }
                if (inner.HasAggregation())
                { createdView.AggregationsStatus = inner.Aggregations.Value; }
                this.UpdateViewContentTypeProperties(viewDefinition, web, list, createdView, siteList);
                createdView.Update();
                context.ExecuteQuery();
            }
        }
    }
}
