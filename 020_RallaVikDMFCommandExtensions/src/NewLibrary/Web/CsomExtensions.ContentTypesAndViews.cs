using RallaVik.DMF.CommandExtensions.Configurations;
using RallaVik.DMF.CommandExtensions.NewLibrary.Configurations;
using RallaVik.DMF.CommandExtensions.NewLibrary.Utilities;
using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using System.Linq;
using Logging = RallaVik.DMF.Interop.Logging;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.Web
{
    internal static partial class CsomExtensions
    {
        /// <summary>
        /// A site collection is configurable when the new-library configuration holds an entry for its URL.
        /// </summary>
        internal static bool IsGenericSiteCollection(ClientContext context)
        {
            var site = context.Site;
            context.Load(site, s => s.Url);
            context.ExecuteQuery();
            return CreateCommandUtility.GetLibraryConfiguration(site.Url) != null;
        }

        /// <summary>
        /// Puts the content type first in the root folder's order, so new items get it by default.
        /// </summary>
        private static void SetDefaultContentType(List list, ContentTypeId contentTypeId)
        {
            var rootFolder = list.RootFolder;
            list.Context.Load(rootFolder, f => f.ContentTypeOrder);
            list.Context.ExecuteQuery();

            var order = rootFolder.ContentTypeOrder.Where(id => id.StringValue != contentTypeId.StringValue).ToList();
            order.Insert(0, contentTypeId);
            rootFolder.UniqueContentTypeOrder = order;
            rootFolder.Update();
            list.Context.ExecuteQuery();
        }

        /// <summary>
        /// Makes the library's default content type the one the library definition names first; a definition
        /// without content types leaves the library as it is.
        /// </summary>
        internal static bool TryUpdateLibraryContentTypeProperties(this ClientContext context, List list, List<LibraryContentType> contentTypes)
        {
            try
            {
                var first = contentTypes?.FirstOrDefault();
                if (first == null)
                {
                    return true;
                }

                context.Load(list, l => l.ContentTypes);
                context.ExecuteQuery();
                var contentType = list.ContentTypes.FirstOrDefault(ct => ct.Name.Equals(first.Name, StringComparison.OrdinalIgnoreCase));
                if (contentType == null)
                {
                    Logging.LogError($"Failed to find the library content type named '{first.Name}'.");
                    return false;
                }

                SetDefaultContentType(list, contentType.Id);
                return true;
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                return false;
            }
        }

        /// <summary>
        /// Adds the list instance's views, each with its query, fields, row limit, scope and content type.
        /// </summary>
        private static bool TryAddViewsToLibrary(ClientContext context, Microsoft.SharePoint.Client.Web web, List list, ViewCollection views, ListInstance listInstance)
        {
            try
            {
                context.Load(list, l => l.Fields);
                context.ExecuteQuery();

                foreach (var viewDefinition in listInstance.Views)
                {
                    var inner = viewDefinition.GetInnerViewProperties();
                    var creationInformation = new ViewCreationInformation
                    {
                        Title = viewDefinition.DisplayName,
                        ViewTypeKind = viewDefinition.ViewType,
                        SetAsDefaultView = viewDefinition.IsDefaultView,
                        ViewFields = inner?.ViewFieldsToNameArrary(list.Fields) ?? new string[0],
                        Query = inner?.Query == null ? null : inner.GetQueryUnstandarisedXml(),
                        Paged = inner?.RowLimit?.Paged ?? false,
                        RowLimit = inner?.RowLimit != null && inner.RowLimit.TryGetValue(out uint? rowLimit) ? rowLimit.Value : 30
                    };

                    var createdView = views.Add(creationInformation);
                    createdView.Scope = viewDefinition.ViewScope;
                    createdView.MobileView = viewDefinition.IsMobileView;
                    createdView.MobileDefaultView = viewDefinition.IsMobileDefaultView;
                    createdView.JSLink = inner?.JSLink;
                    if (inner?.HasAggregation() ?? false)
                    {
                        createdView.Aggregations = inner.Aggregations.Value;
                        createdView.AggregationsStatus = "On";
                    }

                    if (!TryUpdateViewContentTypeProperties(viewDefinition, web, list, createdView, listInstance))
                    {
                        return false;
                    }

                    createdView.Update();
                    context.ExecuteQuery();
                }

                return true;
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                return false;
            }
        }

        /// <summary>
        /// The settings list's internal names of the extended properties' source columns; false when none of them
        /// is on the list.
        /// </summary>
        private static bool TryGetUserViewFields(ClientContext context, List list, List<ExtendedProperty> extendedProperties, out List<string> userViewFields)
        {
            context.Load(list, l => l.Fields, l => l.Title);
            context.ExecuteQuery();

            userViewFields = extendedProperties
                .Where(p => !string.IsNullOrWhiteSpace(p.SourceColumn))
                .Select(p => list.Fields.FirstOrDefault(f => f.InternalName.Equals(p.SourceColumn, StringComparison.OrdinalIgnoreCase) || f.Title.Equals(p.SourceColumn, StringComparison.OrdinalIgnoreCase))?.InternalName)
                .Where(name => name != null)
                .ToList();

            if (userViewFields.Count == 0)
            {
                Logging.LogError($"The new library extension - the '{list.Title}' list has none of the configured user columns.");
                return false;
            }

            return true;
        }
    }
}
