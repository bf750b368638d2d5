/*
 * Extends SharePoint client object model types with steps that provision and maintain a library
 * from a ListInstance definition. These steps create the list, add content types and choose a
 * default, replace or copy views, write constant formulas into calculated columns, set a user
 * column default and build folder trees. Work is queued on the ClientContext and sent with
 * ExecuteQuery, so loads, updates and deletes reach the server in the order the calls run. View
 * replacement and copying share one pattern: visible target views are renamed to a 'View Marked
 * For Deletion' title, new views are added, the collection is reloaded, and DeleteViews removes
 * the renamed ones. Methods named Try log and return false for the failures they check; exceptions
 * they do not catch reach the caller.
 */
using RallaVik.DMF.CommandExtensions.Configurations;
using RallaVik.DMF.CommandExtensions.NewLibrary.Configurations;
using RallaVik.DMF.CommandExtensions.NewLibrary.ViewModel;
using RallaVik.DMF.Interop.Utilities;
using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Caching;
using Logging = RallaVik.DMF.Interop.Logging;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.Web
{
    internal static partial class CsomExtensions
    {
        /// <summary>
        /// Looks up a field by exact, case-sensitive internal name in an already loaded collection,
        /// then makes one round-trip to read its Formula. A missing field gives false without a
        /// query, and any exception from the lookup, cast or query is logged and also gives false
        /// with a null formula.
        /// </summary>
        internal static bool TryGetCalculatedFormula(this FieldCollection fields, string InternalName, out string formula)
        {
            try
            {
                Field field = fields.FirstOrDefault(f => f.InternalName.Equals(InternalName));
                if (field == null)
                {
                    formula = null;
                    return false;
                }

                // CastTo only reinterprets the client-side proxy so the Formula property can be
                // requested; the server query below is what actually reads the value.
                FieldCalculated calculatedField = fields.Context.CastTo<FieldCalculated>(field);
                fields.Context.Load(calculatedField, cf => cf.Formula);
                fields.Context.ExecuteQuery();
                formula = calculatedField.Formula;
                return true;
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                formula = null;
                return false;
            }
        }

        /// <summary>
        /// Maps the ListInstance title, leaf URL, template type and description onto the creation
        /// info and sends everything in one ExecuteQuery. Nothing is caught here, so a failed
        /// creation, such as a clashing URL, throws to the caller.
        /// </summary>
        internal static List CreateList(this ClientContext context, ListInstance listInstance)
        {
            var web = context.Web;
            var listCreationInformation = new ListCreationInformation
            {
                Title = listInstance.Title,
                Url = listInstance.LeafUrl,
                TemplateType = listInstance.TemplateType,
                Description = listInstance.Description
            };
            List list = web.Lists.Add(listCreationInformation);
            list.Update();
            context.ExecuteQuery();
            return list;
        }

        /// <summary>
        /// GetByTitle is resolved lazily, so a missing title only surfaces as an exception from
        /// ExecuteQuery. That exception is logged and turned into false with a null list.
        /// </summary>
        internal static bool TryGetList(this ClientContext context, string libraryName, out List list)
        {
            try
            {
                list = context.Web.Lists.GetByTitle(libraryName);
                context.Load(list);
                context.ExecuteQuery();
                return true;
            }
            catch (Exception ex)
            {
                Logging.LogError($"Failed to load list with the title '{libraryName}'. {ex}");
                list = null;
                return false;
            }
        }

        /// <summary>
        /// Reads the first item of the list and maps each user column named by TryGetUserViewFields
        /// to that user's email. The list must hold at least one item, and any exception, including
        /// a column missing from the item's values, is logged and returns false.
        /// </summary>
        internal static bool TryGetSitePropertiesFromList(
            this ClientContext context,
            List list,
            List<ExtendedProperty> extendedProperties,
            out SitePropertyValues sitePropertyValues)
        {
            try
            {
                if (!TryGetUserViewFields(
                    context,
                    list,
                    extendedProperties,
                    out var userViewFields))
                {
                    sitePropertyValues = null;
                    return false;
                }

                // Builds one FieldRef per user column, so fields Owner and Manager give "<FieldRef
                // Name='Owner'/><FieldRef Name='Manager'/>".
                string viewFields = $@"{string.Join("", userViewFields.Select(f => $"<FieldRef Name='{f}'/>"))}";
                // RowLimit 1 restricts the query to a single item, which is why exactly one result
                // is treated as success.
                string viewXml = $@"<View><ViewFields>{viewFields}</ViewFields><RowLimit>1</RowLimit></View>";

                CamlQuery camlQuery = new CamlQuery { ViewXml = viewXml };

                ListItemCollection listItemCollection = list.GetItems(camlQuery);
                context.Load(listItemCollection);
                context.ExecuteQuery();

                ListItem listItem = listItemCollection.Count == 1 ? listItemCollection[0] : null;
                if (listItem == null)
                {
                    Logging.LogError($"The new library extension - the '{list.Title}' list is empty.");
                    sitePropertyValues = null;

                    return false;
                }

                sitePropertyValues = new SitePropertyValues();
                foreach (var userViewField in userViewFields)
                {
                    // A column that is empty or does not hold a user value yields null here, and
                    // null is stored as the email.
                    var userFieldValue = listItem.FieldValues[userViewField] as FieldUserValue;
                    // When the same column name appears twice, the first value is kept and the
                    // later one is skipped, because Add would throw on a duplicate key.
                    if (!sitePropertyValues.ContainsKey(userViewField))
                    {
                        sitePropertyValues.Add(userViewField, userFieldValue?.Email);
                    }
                }

                return true;
            }
            catch (Exception ex)
            {

                Logging.LogError(ex);
                sitePropertyValues = null;

                return false;
            }
        }

        /// <summary>
        /// Loads the list's view collection in its own round-trip and returns it.
        /// </summary>
        internal static ViewCollection GetLibraryViews(this List list)
        {
            ViewCollection libraryViewCollection = list.Views;
            list.Context.Load(libraryViewCollection);
            list.Context.ExecuteQuery();
            return libraryViewCollection;
        }

        /// <summary>
        /// Only ContentTypesEnabled is copied from the definition; the change is sent immediately.
        /// </summary>
        internal static void UpdateListProperties(this ClientContext context, List list, ListInstance listInstance)
        {
            list.ContentTypesEnabled = listInstance.ContentTypesEnabled;
            list.Update();
            context.ExecuteQuery();
        }

        /// <summary>
        /// Adds the bound content types to a new list, may remove the content type the list started
        /// with, and then sets the default. It requires at least one binding. The list's first
        /// content type must derive from root id 0x0101 or 0x01, where the root is the text before
        /// the first "00".
        /// </summary>
        internal static bool TryCreateListContentTypes(this ClientContext context, List list, ListInstance listInstance)
        {
            if (listInstance.ContentTypeBindings.Count == 0)
            {
                Logging.LogError("Invalid XML list instance has no content type bindings.");
                return false;
            }

            var web = context.Web;
            context.Load(web, theWeb => theWeb.AvailableContentTypes);
            context.Load(list, theList => theList.ContentTypes);
            context.ExecuteQuery();

            var existingContentType = list.ContentTypes.FirstOrDefault();
            if (existingContentType == null)
            {
                Logging.LogError("Failed to find the existing content type in the list.");
                return false;
            }

            // IndexOf returns -1 when "00" is absent and 0 when the id starts with it, so both
            // cases are rejected before Substring can run with a bad length.
            if (existingContentType.StringId.IndexOf("00") < 1)
            {
                Logging.LogError($"Invalid content type id of '{existingContentType.StringId}'.");
                return false;
            }

            // For an id of 0x010100AB, the first "00" sits at index 6, so the root is 0x0101; for
            // 0x0100AB it sits at index 4, giving 0x01.
            string rootContentTypeId = existingContentType.StringId.Substring(0, existingContentType.StringId.IndexOf("00"));
            if (!(rootContentTypeId == "0x0101" ||
                rootContentTypeId == "0x01"))
            {
                Logging.LogError($"Invalid root content type id of '{rootContentTypeId}'.");
                return false;
            }

            // The additions queued by this call are sent by the ExecuteQuery just below, which
            // also reloads the content types so the count reflects them.
            if (!TryAddContentTypesToList(context, web, list, listInstance)) return false;

            context.Load(list, theList => theList.ContentTypes);
            context.ExecuteQuery();

            // Delete the existing list content types to not break the list when content types are deleted from the site.
            var listContentTypeToKeep = listInstance.ContentTypeBindings
                .FirstOrDefault(ctb => ctb.ContentTypeID
                    .Equals(rootContentTypeId, StringComparison.OrdinalIgnoreCase));

            // The original content type's own id starts with root plus "00", so it is part of this
            // count. A count above 1 means at least one other child type remains after it is
            // deleted.
            var listContentTypesCount = list.ContentTypes
                .Count(ct => IsChildContentType(ct, rootContentTypeId + "00"));

            // The original is deleted only when no binding names the bare root id and another
            // child type exists. For example, a root of 0x0101, bindings that do not include
            // 0x0101, and two child types lead to the original being deleted.
            if (listContentTypeToKeep == null && listContentTypesCount > 1)
            {
                try
                {
                    existingContentType.DeleteObject();
                    context.ExecuteQuery();
                }
                catch (Exception ex)
                {
                    Logging.LogError($"Failed to delete the '{existingContentType.StringId}' existing content type from the list. {ex}");
                    return false;
                }
            }

            return TryEnsureDefaultContentType(context, list, listInstance);
        }

        /// <summary>
        /// This is a case-insensitive prefix test, so a content type matches its own id and every
        /// id that extends it.
        /// </summary>
        private static bool IsChildContentType(ContentType contentType, string contentTypeId)
        {
            return contentType.Id.StringValue.StartsWith(contentTypeId, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Works like TryCreateListContentTypes for an existing library. It adds any missing bound
        /// types and sets the default, but it neither checks the root id nor deletes anything.
        /// </summary>
        internal static bool TryUpdateLibraryContentTypes(this ClientContext context, List list, ListInstance listInstance)
        {
            if (listInstance.ContentTypeBindings.Count == 0)
            {
                Logging.LogError("Invalid XML list instance has no content type bindings.");
                return false;
            }

            var web = context.Web;
            context.Load(web, theWeb => theWeb.AvailableContentTypes);
            context.Load(list, theList => theList.ContentTypes);
            context.ExecuteQuery();

            if (!TryAddContentTypesToList(context, web, list, listInstance)) return false;

            return TryEnsureDefaultContentType(context, list, listInstance);
        }

        /// <summary>
        /// Expects list.ContentTypes and web.AvailableContentTypes to be loaded already. Each
        /// AddExistingContentType is only queued, so the caller's next ExecuteQuery sends it. If a
        /// later binding fails, additions queued for earlier bindings stay pending in the context.
        /// </summary>
        private static bool TryAddContentTypesToList(this ClientContext context, Microsoft.SharePoint.Client.Web web, List list, ListInstance listInstance)
        {
            var listContentTypes = list.ContentTypes
                .ToDictionary(ct => ct.Id.StringValue, ct => ct);

            // Add content type bindings to the list.
            foreach (var contentTypeBinding in listInstance.ContentTypeBindings)
            {
                // A binding counts as present when any list content type id starts with its id.
                // For example, binding 0x0101 is satisfied by a list type 0x010100AB.
                var contentTypeBindingId = listContentTypes.Keys
                    .FirstOrDefault(Id => Id.StartsWith(contentTypeBinding.ContentTypeID, StringComparison.OrdinalIgnoreCase));
                if (contentTypeBindingId != null) continue; // already have that content type.

                // The first site type whose id starts with the binding id is added, which can be a
                // child of the bound type when the exact id is absent.
                var contentTypeToAddToList = web.AvailableContentTypes
                    .FirstOrDefault(ct => ct.Id.StringValue
                    .StartsWith(contentTypeBinding.ContentTypeID, StringComparison.OrdinalIgnoreCase));
                if (contentTypeToAddToList == null)
                {
                    Logging.LogError($"Content type with '{contentTypeBinding.ContentTypeID}' id is not present in the site collection.");
                    return false;
                }
                list.ContentTypes.AddExistingContentType(contentTypeToAddToList);
            }

            return true;
        }

        /// <summary>
        /// Reloads the list's content types so that types added by the preceding steps are visible.
        /// The first binding flagged IsDefault is then matched by id prefix and passed to
        /// SetDefaultContentType. With no default binding, nothing changes and the result is true.
        /// </summary>
        private static bool TryEnsureDefaultContentType(this ClientContext context, List list, ListInstance listInstance)
        {
            // Set default content type if there is one.
            context.Load(list, theList => theList.ContentTypes);
            context.ExecuteQuery();

            var defaultContentTypeBinding = listInstance.ContentTypeBindings
                .FirstOrDefault(ctb => ctb.IsDefault);

            if (defaultContentTypeBinding != null)
            {
                var defaultContentType = list.ContentTypes
                        .FirstOrDefault(ct => ct.Id.StringValue
                            .StartsWith(defaultContentTypeBinding.ContentTypeID, StringComparison.OrdinalIgnoreCase));
                if (defaultContentType == null)
                {
                    Logging.LogError($"Failed to find library content type starting with '{defaultContentTypeBinding.ContentTypeID}'.");
                    return false;
                }

                SetDefaultContentType(list, defaultContentType.Id);
            }

            return true;
        }

        /// <summary>
        /// Replaces library views with those in the ListInstance definition. When
        /// updatelibraryViewOptions is null, every visible view is marked for deletion. Otherwise
        /// only views whose title exactly matches a definition's DisplayName are handled: an option
        /// with Overwrite marks the existing view, and an option without it drops the definition so
        /// the existing view is kept.
        /// </summary>
        internal static bool TryUpdateListViews(
            this ClientContext context,
            List list,
            ListInstance listInstance,
            List<LibraryViewOption> updatelibraryViewOptions = null)
        {
            if (listInstance.Views.Count == 0)
            {
                Logging.LogError("Invalid XML the list instance has no views.");
                return false;
            }

            var web = context.Web;
            context.Load(web, w => w.AvailableContentTypes);
            context.Load(list, l => l.ContentTypes, l => l.Views);
            context.ExecuteQuery();

            var libraryViewCollection = list.Views;
            var viewsToDelete = new List<string>();

            // Each rename is sent immediately with its index, so three visible views at indexes 0
            // to 2 become 'View Marked For Deletion 2', then 1, then 0. These unique titles are
            // what DeleteViews matches later.
            for (int i = list.Views.Count - 1; i > -1; i--)
            {
                var view = list.Views[i];

                if (updatelibraryViewOptions != null)
                {
                    var duplicateView = listInstance.Views
                        .FirstOrDefault(v => v.DisplayName.Equals(view.Title));
                    if (duplicateView != null)
                    {
                        // A definition that shares a hidden view's title stops the whole update
                        // before any further views are renamed.
                        if (view.Hidden)
                        {
                            Logging.LogError($"Invalid XML the list instance contains a view called '{view.Title}' that clashes with an existing hidden view in the library.");
                            return false;
                        }

                        var libraryViewOption = updatelibraryViewOptions
                            .FirstOrDefault(l => l.ViewName.Equals(duplicateView.DisplayName));
                        if (libraryViewOption == null)
                        {
                            Logging.LogError($"There is no corresponding library view option for the duplicate view '{duplicateView.DisplayName}'.");
                            return false;
                        }

                        if (libraryViewOption.Overwrite)
                        {
                            view.Title = $"View Marked For Deletion {i}";
                            view.Update();
                            context.ExecuteQuery();
                            viewsToDelete.Add(view.Title);
                        }
                        else
                        {
                            // This removes the definition from the caller's ListInstance, so the
                            // add step below skips it and the existing view stays untouched.
                            if (!listInstance.Views.Remove(duplicateView))
                            {
                                Logging.LogError($"Failed to remove duplicate view '{duplicateView.DisplayName}' from list instance.");
                                return false;
                            }
                        }
                    }
                }
                else
                {
                    if (!view.Hidden)
                    {
                        view.Title = $"View Marked For Deletion {i}";
                        view.Update();
                        context.ExecuteQuery();
                        viewsToDelete.Add(view.Title);
                    }
                }
            }

            // Reloading refreshes the collection with the renamed titles before new views are
            // added alongside them.
            context.Load(libraryViewCollection);
            context.ExecuteQuery();

            // Add new views.
            if (!TryAddViewsToLibrary(context, web, list, libraryViewCollection, listInstance))
                return false;

            // Reloading again makes the collection contain the renamed views so DeleteViews can
            // find them by title. The old views are removed only after the new ones were added
            // successfully.
            context.Load(libraryViewCollection);
            context.ExecuteQuery();

            // Delete the old views that are no longer needed.
            DeleteViews(context, libraryViewCollection, viewsToDelete);

            return true;
        }

        /// <summary>
        /// Replaces every visible view of the destination list with copies of the source list's
        /// visible, non-personal views. It uses the same rename, add, reload and delete order as
        /// TryUpdateListViews, and exceptions are not caught.
        /// </summary>
        internal static void CopyListViews(this ClientContext context, List sourceList, List destinationList)
        {
            var sourceViews = sourceList.Views;
            var destinationViews = destinationList.Views;
            context.Load(sourceViews);
            context.Load(destinationViews);
            context.ExecuteQuery();

            var viewsToDelete = new List<string>();

            for (int i = destinationViews.Count - 1; i > -1; i--)
            {
                var view = destinationViews[i];
                if (!view.Hidden)
                {
                    view.Title = $"View Marked For Deletion {i}";
                    view.Update();
                    context.ExecuteQuery();
                    viewsToDelete.Add(view.Title);
                }
            }

            context.Load(destinationViews);
            context.ExecuteQuery();

            // Copy views.
            CopyViews(context, sourceViews, destinationList);

            context.Load(destinationViews);
            context.ExecuteQuery();

            // Delete old views that are no longer needed.
            DeleteViews(context, destinationViews, viewsToDelete);
        }

        /// <summary>
        /// Each source view costs one round-trip to load its properties and two more when it is
        /// copied.
        /// </summary>
        private static void CopyViews(this ClientContext context, ViewCollection sourceViews, List destinationList)
        {
            // AssociatedContentTypeId and ViewType2 are requested and copied only when the URL is
            // recognised as a 365 environment.
            bool is365Environment = DMFUrlUtility.Is365(context.Url);
            foreach (var view in sourceViews)
            {
                if (is365Environment)
                {
                    context.Load(view,
                    v => v.Hidden,
                    v => v.PersonalView,
                    v => v.ViewQuery,
                    v => v.RowLimit,
                    v => v.ViewType,
                    v => v.Scope,
                    v => v.ViewFields,
                    v => v.Paged,
                    v => v.BaseViewId,
                    v => v.ViewData,
                    v => v.ViewType2,
                    v => v.AssociatedContentTypeId);
                }
                else
                {
                    context.Load(view,
                    v => v.Hidden,
                    v => v.PersonalView,
                    v => v.ViewQuery,
                    v => v.RowLimit,
                    v => v.ViewType,
                    v => v.Scope,
                    v => v.ViewFields,
                    v => v.Paged,
                    v => v.BaseViewId,
                    v => v.ViewData);
                }
                context.ExecuteQuery();

                if (!view.Hidden && !view.PersonalView)
                {
                    // The parse result is ignored, so an unrecognised ViewType string leaves
                    // viewType at the default ViewType value.
                    Enum.TryParse(view.ViewType, true, out ViewType viewType);
                    var viewCreationInfo = new ViewCreationInformation
                    {
                        Title = view.Title,
                        ViewFields = view.ViewFields.ToArray(),
                        ViewTypeKind = viewType,
                        PersonalView = false, // can't create personal views
                        SetAsDefaultView = view.DefaultView,
                        Paged = view.Paged,
                        RowLimit = view.RowLimit,
                        baseViewId = Convert.ToInt32(view.BaseViewId),
                        ViewData = view.ViewData
                    };

                    // Query is set only when the source has a non-blank query, so a view without
                    // one gets the default query rather than an empty string.
                    if (!string.IsNullOrWhiteSpace(view.ViewQuery))
                    {
                        viewCreationInfo.Query = view.ViewQuery;
                    }

                    if (is365Environment)
                    {
                        viewCreationInfo.AssociatedContentTypeId = view.AssociatedContentTypeId;
                        viewCreationInfo.ViewType2 = view.ViewType2;
                    }

                    var createdView = destinationList.Views.Add(viewCreationInfo);
                    // Scope, mobile settings and aggregations are applied after creation in a
                    // second update, because the creation info above does not carry them.
                    context.Load(createdView, v => v.Scope, v => v.Aggregations, v => v.MobileView, v => v.MobileDefaultView);
                    context.ExecuteQuery();

                    // update scope
                    createdView.Scope = view.Scope;
                    createdView.MobileView = view.MobileView;
                    createdView.MobileDefaultView = view.MobileDefaultView;
                    createdView.Aggregations = view.Aggregations;
                    createdView.Update();
                    context.ExecuteQuery();
                }
            }
        }

        /// <summary>
        /// Deletes views by exact title from a collection that must already be loaded with those
        /// titles. Missing or hidden entries are logged and skipped, and all deletions are sent in
        /// a single ExecuteQuery. An empty list returns before any server call.
        /// </summary>
        private static void DeleteViews(this ClientContext context, ViewCollection views, List<string> viewsToDelete)
        {
            if (!viewsToDelete.Any())
                return;

            foreach (var viewTitle in viewsToDelete)
            {
                var view = views
                    .FirstOrDefault(v => v.Title.Equals(viewTitle));
                if (view == null)
                {
                    // This shouldn't happen.
                    Logging.LogWarning($"Failed to find view to delete '{viewTitle}' in library.");
                    continue;
                }
                if (view.Hidden)
                {
                    Logging.LogWarning($"View marked for deletion '{viewTitle}' is hidden in library.");
                    continue;
                }
                view.DeleteObject();
            }
            context.ExecuteQuery();
        }

        /// <summary>
        /// Assigns a content type to a view being created, based on the view definition's
        /// ContentTypeID. Both web.AvailableContentTypes and list.ContentTypes must already be
        /// loaded. The method only sets properties on createdView, so the caller must still call
        /// Update and ExecuteQuery. When no matching type is found, the view is left as is and the
        /// result is still true.
        /// </summary>
        private static bool TryUpdateViewContentTypeProperties(
            ListInstanceView viewDefinition,
            Microsoft.SharePoint.Client.Web web,
            List list,
            Microsoft.SharePoint.Client.View createdView,
            ListInstance listInstance)
        {
            if (viewDefinition.Has_ContentTypeID() &&
                !viewDefinition.ContentTypeID.Equals("0x", StringComparison.OrdinalIgnoreCase))
            {
                ContentTypeId contentTypeId = null;

                // This id is matched exactly against the site's available content types instead of
                // through the list's bindings.
                if (viewDefinition.ContentTypeID.Equals("0x012001", StringComparison.OrdinalIgnoreCase)) // Default content type
                {
                    var contentType = web.AvailableContentTypes.FirstOrDefault(ct => ct.Id.StringValue.Equals(viewDefinition.ContentTypeID, StringComparison.OrdinalIgnoreCase));
                    if (contentType != null)
                    {
                        contentTypeId = contentType.Id;
                    }
                }
                else
                {
                    // Find the parent root content type id from the content type bindings.
                    var parentContentTypeId = listInstance
                        .ContentTypeBindings
                        .Where(ctb => viewDefinition.ContentTypeID.StartsWith(ctb.ContentTypeID, StringComparison.OrdinalIgnoreCase))
                        .OrderByDescending(ctb => ctb.ContentTypeID.Length)
                        .FirstOrDefault();

                    if (parentContentTypeId == null)
                    {
                        Logging.LogError($"Failed to find parent content type for content type id '{viewDefinition.ContentTypeID}'.");
                        return false;
                    }

                    // Per MS docs, the id of a content type that inherits from another content type consists of the parent content type ID, followed by 00, followed by a unique hex identifier
                    // For a content type with ID 0x0101, items, you could create three child content types with IDs 0x010100AD, 0x010100C9, and 0x010100E5. Note that all child content type identifiers begin with 0x010100.
					// Source: https://learn.microsoft.com/en-us/sharepoint/dev/general-development/content-type-ids
					contentTypeId = list.ContentTypes
                        .Where(ct => ct.Id.StringValue.StartsWith(parentContentTypeId.ContentTypeID + "00"))
                        .OrderBy(c => c.Id.StringValue.Length)
                        .FirstOrDefault()?.Id;
                }

                if (contentTypeId != null)
                {
                    createdView.ContentTypeId = contentTypeId;
                    createdView.DefaultViewForContentType = viewDefinition.DefaultViewForContentType;
                }
            }

            return true;
        }

        /// <summary>
        /// Writes the library name and number as constant formulas into the mvLibraryName and
        /// mvLibraryNumber columns, skipping either column if it is not in fieldDictionary.
        /// </summary>
        internal static void UpdateLibraryDetails(
            this ClientContext context,
            List list,
            Dictionary<string, Microsoft.SharePoint.Client.Field> fieldDictionary,
            string libraryName,
            string libraryNumber)
        {
            UpdateLibraryFormula(context, list, fieldDictionary, "mvLibraryName", libraryName);
            UpdateLibraryFormula(context, list, fieldDictionary, "mvLibraryNumber", libraryNumber);
        }

        /// <summary>
        /// Casts the column to a text field and sets its default value, sending the change
        /// immediately.
        /// </summary>
        internal static void UpdateLibraryUser(this ClientContext context, List list, string internalNameDestinationColumn, string userDefaultValue)
        {
            Field field = list.Fields.GetByInternalNameOrTitle(internalNameDestinationColumn);
            var column = context.CastTo<FieldText>(field);
            column.DefaultValue = userDefaultValue; // this is the display value of the user
            column.Update();
            context.ExecuteQuery();
        }

        /// <summary>
        /// Costs one round-trip to read the web title. The site number is the last URL segment
        /// after a trailing slash is trimmed, so /sites/1234/ gives 1234. The site name is always
        /// written, but an empty last segment skips the site number.
        /// </summary>
        internal static void UpdateLibrarySiteDetails(
            this ClientContext context,
            string webUrl,
            List list,
            Dictionary<string, Microsoft.SharePoint.Client.Field> fieldDictionary)
        {
            Microsoft.SharePoint.Client.Web web = context.Web;
            context.Load(web, w => w.Title);
            context.ExecuteQuery();

            string siteName = web.Title;
            string sitenNumber = webUrl.TrimEnd('/').Split('/').LastOrDefault();

            UpdateLibraryFormula(context, list, fieldDictionary, "mvSiteName", siteName);
            if (!string.IsNullOrWhiteSpace(sitenNumber))
            {
                UpdateLibraryFormula(context, list, fieldDictionary, "mvSiteNumber", sitenNumber);
            }
        }

        /// <summary>
        /// Sets the formula to a quoted constant, so the value Contracts becomes ="Contracts". One
        /// round-trip is made per column, and internal names missing from fieldDictionary are
        /// ignored.
        /// </summary>
        private static void UpdateLibraryFormula(ClientContext context, List list, Dictionary<string, Microsoft.SharePoint.Client.Field> fieldDictionary, string internalName, string value)
        {
            Field field;
            if (!fieldDictionary.TryGetValue(internalName, out field)) return;

            FieldCalculated calculatedField = context.CastTo<FieldCalculated>(field);
            calculatedField.Formula = $"=\"{value}\"";
            calculatedField.Update();
            context.ExecuteQuery();
        }

        /// <summary>
        /// An empty folder structure returns before the root folder is loaded.
        /// </summary>
        internal static void CreateLibraryContent(this ClientContext context, List list, FolderStructure folderStructure)
        {
            if (folderStructure.Folders.Count == 0) return;

            Microsoft.SharePoint.Client.Folder rootFolder = list.RootFolder;
            context.Load(rootFolder);
            context.ExecuteQuery();

            foreach (var folder in folderStructure.Folders)
            {
                CreateFolder(rootFolder, folder);
            }
        }

        /// <summary>
        /// Each folder is sent in its own ExecuteQuery before recursing, so a parent exists on the
        /// server before its subfolders are added. The tree is created depth-first.
        /// </summary>
        private static void CreateFolder(Microsoft.SharePoint.Client.Folder parentFolder, LibraryFolder folder)
        {
            Microsoft.SharePoint.Client.Folder newFolder = parentFolder.Folders.Add(folder.Name);
            parentFolder.Context.ExecuteQuery();

            foreach (var subfolder in folder.Folders)
            {
                CreateFolder(newFolder, subfolder);
            }
        }
    }
}
