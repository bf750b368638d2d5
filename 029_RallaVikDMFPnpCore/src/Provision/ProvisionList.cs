/*
 * Applies a SharePoint list or library package as a fixed sequence of steps. Each step runs only
 * when the shared PackageContext holds its component and otherwise returns at once. Every step
 * finds its target through the context's parent URL and generic list description, and does its
 * work through the processor's CsomHelper. A completed step advances UI progress by the size of
 * its component list. Create or update also appends a ResultComponent for the resulting list to
 * the caller's collection, and the later steps change columns, content types, views and settings
 * on that list.
 */
using RallaVik.DMF.PnpCore.Domain;
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Components;
using RallaVik.DMF.PnpCore.Domain.Csom;
using RallaVik.DMF.PnpCore.Domain.MV;
using RallaVik.DMF.PnpCore.Domain.PnP;
using RallaVik.DMF.PnpCore.Domain.Progress;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.Shared.Domain.Response;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using SiteList = RallaVik.DMF.PnpCore.Domain.PnP.SiteList;
namespace RallaVik.DMF.PnpCore.Provision
{
    internal static class ProvisionList
    {
        /// <summary>
        /// The order is required: FindList stores a located list in context.Parameters before
        /// CreateOrUpdateList decides between update and create, and every step after creation acts
        /// on the list that step produced or updated.
        /// </summary>
        internal static void Execute(PackageProcessor packageProcessor, PackageContext context, List<ResultComponent> resultComponents)
        {
            DeleteList(packageProcessor, context);
            FindList(packageProcessor, context);
            CreateOrUpdateList(packageProcessor, context, resultComponents);
            AddColumnsToListContentTypes(packageProcessor, context);
            DeleteContentTypesFromList(packageProcessor, context);
            DeleteViewsFromList(packageProcessor, context);
            AdditionalListSettings(packageProcessor, context);
            SetColumnDefaultValues(packageProcessor, context);
            SetCalculatedColumns(packageProcessor, context);
            SetRequiredColumns(packageProcessor, context);
            HideContentTypeColumns(packageProcessor, context);
        }
        /// <summary>
        /// Deletion only runs when this run created a new site collection or site and did not
        /// create a team; otherwise only a warning is logged. A failure that escapes the retries is
        /// logged and swallowed, so provisioning continues.
        /// </summary>
        private static void DeleteList(PackageProcessor packageProcessor, PackageContext context)
        {
            if (context.ContainsDeleteSiteListsComponent() == false)
            {
                return;
            }
            context.DiagnosticsAddMinorDivider();
            context.DiagnosticsAppendLine("Delete Site List");
            packageProcessor.UpdateUIMessage("Deleting List", ProgressType.UpdateMessage);
            // Fix for prevention of deleting in pre-existing environment
            if ((context.CreatedSiteCollection() || context.CreatedSite()) && context.CreatedTeam() == false)
            {
                string parentUrl = context.GetSiteListParentUrl();
                try
                {
                    context.DiagnosticsAppendLineIndented(MethodBase.GetCurrentMethod().Name + "(siteUrl='" + parentUrl + "'," + context.GetDeleteSiteListsComponent().DeleteSiteListsToString() + ")");
                    // RetryHelper repeats the delete call; an exception that still escapes is
                    // caught below and written to diagnostics rather than rethrown.
                    RetryHelper.Execute(() =>
                    {
                        packageProcessor.CsomHelper.DeleteList(parentUrl, context.GetDeleteSiteListsComponent());
                    }, 7, true);
                }
                catch (Exception ex)
                {
                    context.DiagnosticsAppendLineIndented("Failed to delete list, skipping component. " + ex.Message);
                }
            }
            else
            {
                context.DiagnosticsAppendLine("Warning: the delete list component cannot be run unless a new site collection or new site has been created");
            }
            // Progress is advanced whether the delete succeeded, failed or was skipped, so the
            // progress total still adds up.
            packageProcessor.IncrementUIProgress(context.DeleteSiteListsComponentList.Count, ProgressType.LogIncrement);
        }
        /// <summary>
        /// Unlike a failed delete, a list that cannot be found is fatal: the ProvisioningException
        /// halts provisioning, and progress is not incremented in that case.
        /// </summary>
        private static void FindList(PackageProcessor packageProcessor, PackageContext context)
        {
            if (context.ContainsFindSiteListsComponent() == false)
            {
                return;
            }
            packageProcessor.UpdateUIMessage("Finding Library", ProgressType.UpdateMessage);
            if (packageProcessor.CsomHelper.TryFindList(context.GetSiteListParentUrl(), context.GetFindSiteListComponent(), out CsomList csomList))
            {
                // Storing the found list in the context parameters makes it available to the later
                // steps that work on an existing list.
                context.Parameters.Add(csomList);
            }
            else
            {
                throw new ProvisioningException("Failed to find the library / list while processing the 'Find List' component." + "\n" + "Unable to upgrade the library / list. Provisioning halted.");
            }
            packageProcessor.IncrementUIProgress(context.FindSiteListComponentList.Count, ProgressType.LogIncrement);
        }
        private static void AddColumnsToListContentTypes(PackageProcessor packageProcessor, PackageContext context)
        {
            if (context.ContainsAddColumnsComponent() == false)
            {
                return;
            }
            packageProcessor.UpdateUIMessage("Adding Columns", ProgressType.UpdateMessage);
            packageProcessor.CsomHelper.UpdateListAddColumns(context.GetSiteListParentUrl(), context.GetGenericSiteListForChildComponent(), context.GetAddColumnsComponent(), context);
            packageProcessor.IncrementUIProgress(context.AddColumnsComponentList.Count, ProgressType.LogIncrement);
        }
        /// <summary>
        /// The component's engine type picks CSOM calls or a PnP template. Either way, the list is
        /// then read back by URL so its real Url and Id can be reported.
        /// </summary>
        private static void CreateOrUpdateList(PackageProcessor packageProcessor, PackageContext context, List<ResultComponent> resultComponents)
        {
            ComponentSiteLists siteListComponent;
            if (context.ContainsSiteListComponent() == false)
            {
                return;
            }
            siteListComponent = context.GetSiteListsComponent();
            if (siteListComponent.EngineType == RallaVik.DMF.PnpCore.Domain.Common.EngineType.CSOM)
            {
                CreateOrUpdateListUsingCsom(packageProcessor, context, siteListComponent);
            }
            else
            {
                CreateOrUpdateListUsingPnp(packageProcessor, context); //Process using the PnP module
            }
            // The trims leave exactly one slash at the join. For example, "host/" and
            // "/sites/a/Docs" give "host/sites/a/Docs".
            string parentUrl = context.WebApplicationUrl.TrimEnd('/') + "/" + packageProcessor.CsomHelper.GetListServerRelativeUrl(context.GetSiteListParentUrl(), context.GetGenericSiteListForChildComponent()).TrimStart('/');

            CsomList list = packageProcessor.CsomHelper.GetListByUrl(parentUrl, context.GetSiteListParentUrl(), true);
            // Template type "101", compared case-insensitively, is reported as a Library and any
            // other value as a List. The same test sets the display string below.
            ProvisionedComponentType componentType = (context.GetGenericSiteListForChildComponent().TemplateType.Equals("101", System.StringComparison.OrdinalIgnoreCase) == true) ? ProvisionedComponentType.Library : ProvisionedComponentType.List;
            resultComponents.Add(new ResultComponent()
            {
                ComponentAsString = (context.GetGenericSiteListForChildComponent().TemplateType.Equals("101", System.StringComparison.OrdinalIgnoreCase) == true) ? "Library" : "List",
                Url = list.Url,
                ComponentTypes = componentType,
                ProvisionedComponents = new List<IProvisionedComponent>
                {
                    new ProvisionedComponent()
                    {
                        ComponentType = componentType,
                        Url = list.Url,
                        Id = list.Id
                    }
                },
            });
            // Progress is only reached when both the create or update and the read-back succeeded,
            // because any exception before this line skips it.
            packageProcessor.IncrementUIProgress(context.SiteListsComponentList.Count, ProgressType.LogIncrement);
        }
        /// <summary>
        /// Only the first object from ToObjects is used, and First throws if the component yields
        /// none. A list already held in the context is updated; otherwise a new list is created
        /// under the parent URL.
        /// </summary>
        private static void CreateOrUpdateListUsingCsom(PackageProcessor packageProcessor, PackageContext context, ComponentSiteLists siteListComponent)
        {
            SiteList customSiteProperties = siteListComponent.ToObjects().First();
            if (context.ContainsCsomSiteList())
            {
                // Update
                packageProcessor.UpdateUIMessage("Updating Library", ProgressType.UpdateMessage);
                packageProcessor.CsomHelper.UpdateList(context.GetCsomSiteList(), siteListComponent, customSiteProperties, context);
            }
            else
            {
                // Create
                packageProcessor.UpdateUIMessage("Creating Library", ProgressType.UpdateMessage);
                GenericSiteList metadata = context.GetGenericSiteList();
                // Creation needs list metadata unless the component is the default one. Without it
                // the step stops rather than creating a list with no properties.
                if (metadata == null && siteListComponent.IsDefault() == false)
                {
                    throw new ProvisioningException("Unable to create library as no library properties have been provided");
                }
                packageProcessor.CsomHelper.CreateList(context.GetSiteListParentUrl(), siteListComponent, customSiteProperties, metadata, context);
            }
        }
        /// <summary>
        /// Create and update differ only in the progress message. Both apply the same "SiteList"
        /// template to the parent web, using that web's template name and configuration id, with
        /// handling limited to the Lists handler.
        /// </summary>
        private static void CreateOrUpdateListUsingPnp(PackageProcessor packageProcessor, PackageContext context)
        {
            string nodeName = "SiteList"; // this is the setting that is required for the SharePoint Pnp configuration file
            if (context.ContainsCsomSiteList())
            {
                // Update
                packageProcessor.UpdateUIMessage("Applying " + nodeName + ".xml to update library (PnP)", ProgressType.UpdateMessage);
            }
            else
            {
                // Create
                packageProcessor.UpdateUIMessage("Applying " + nodeName + ".xml to create library (PnP)", ProgressType.UpdateMessage);
            }
            CsomWeb csomWeb = packageProcessor.CsomHelper.GetWeb(context.GetSiteListParentUrl());
            packageProcessor.ExecuteTemplate(SpScope.Site, context.GetSiteListXml(), csomWeb.WebTemplateNameAndConfigurationId, "Web", nodeName, false, (int)Handlers.Lists, context);
        }
        /// <summary>
        /// Removes the content types named by the component from the target list. Progress moves by
        /// the size of the delete-content-types component list.
        /// </summary>
        private static void DeleteContentTypesFromList(PackageProcessor packageProcessor, PackageContext context)
        {
            if (context.ContainsDeleteContentTypesComponent() == false)
            {
                return;
            }
            packageProcessor.UpdateUIMessage("Deleting Library Content Types", ProgressType.UpdateMessage);
            packageProcessor.CsomHelper.DeleteListContentTypes(context.GetSiteListParentUrl(), context.GetGenericSiteListForChildComponent(), context.Get_DeleteContentTypesComponent());
            packageProcessor.IncrementUIProgress(context.DeleteContentTypesComponentList.Count, ProgressType.LogIncrement);
        }
        /// <summary>
        /// Removes the views named by the component from the target list. Progress moves by the
        /// size of the delete-views component list.
        /// </summary>
        private static void DeleteViewsFromList(PackageProcessor packageProcessor, PackageContext context)
        {
            if (context.ContainsDeleteViewsComponent() == false)
            {
                return;
            }
            packageProcessor.UpdateUIMessage("Deleting Library Views", ProgressType.UpdateMessage);
            packageProcessor.CsomHelper.DeleteListViews(context.GetSiteListParentUrl(), context.GetGenericSiteListForChildComponent(), context.GetDeleteViewsComponent());
            packageProcessor.IncrementUIProgress(context.DeleteViewsComponentList.Count, ProgressType.LogIncrement);
        }
        /// <summary>
        /// Each additional-settings component is applied on its own. A failure in a Relaxed
        /// component is logged and the loop moves on to the next one, while a failure in any other
        /// component is rethrown.
        /// </summary>
        private static void AdditionalListSettings(PackageProcessor packageProcessor, PackageContext context)
        {
            if (context.ContainsSiteListAdditionalSettingsComponent() == false)
            {
                return;
            }
            packageProcessor.UpdateUIMessage("Applying Library Additional Settings", ProgressType.UpdateMessage);
            foreach (ComponentSiteListsAdditionalSettings component in context.GetSiteListsAdditionalSettingsComponents())
            {
                try
                {
                    packageProcessor.CsomHelper.UpdateListAdditionalSettings(context.GetSiteListParentUrl(), context.GetGenericSiteListForChildComponent(), component, packageProcessor.PayloadSourceDirectory, context);
                }
                catch (Exception ex)
                {
                    if (component.ProcessingType == RallaVik.DMF.PnpCore.Domain.Common.ProcessingType.Relaxed)
                    {
                        context.DiagnosticsAppendLineIndented(MethodBase.GetCurrentMethod().Name + " error:RelaxedProcessing" + ":SkippedSiteListAdditionalSettings:" + ex.Message);
                    }
                    else
                    {
                        // Using a bare throw keeps the original exception and its stack trace for
                        // the caller.
                        throw;
                    }
                }
            }
            // Progress is incremented once after the loop, by the full component count, including
            // components that were skipped under Relaxed processing.
            packageProcessor.IncrementUIProgress(context.SiteListsAdditionalSettingsComponentList.Count, ProgressType.LogIncrement);
        }
        /// <summary>
        /// When the parent web is the root site of its site collection, this step logs a skip and
        /// returns before progress is incremented. The check compares both URLs case-insensitively,
        /// ignoring trailing slashes.
        /// </summary>
        private static void SetColumnDefaultValues(PackageProcessor packageProcessor, PackageContext context)
        {
            if (context.ContainsColumnDefaultValuesComponent() == false)
            {
                return;
            }
            packageProcessor.UpdateUIMessage("Setting Column Default Values", ProgressType.UpdateMessage);
            CsomWeb csomWeb = packageProcessor.CsomHelper.GetWeb(context.GetSiteListParentUrl());
            // Fix for [error: Cannot complete this action.]
            if (SharePointHelper.GetRootWebUrl(packageProcessor.HttpClientHelper, csomWeb.Url).TrimEnd('/').Equals(csomWeb.Url.TrimEnd('/'), StringComparison.OrdinalIgnoreCase))
            {
                context.DiagnosticsAppendLineIndented("ColumnDefaultValues:Skipped:Unable to set column default values as web is the root site.");
                return;
            }
            ComponentSiteListsColumnDefaultValues columnDefaultValuesComponent = context.GetColumnDefaultValuesComponent();
            // Turns each column's placeholder property name into a concrete default value taken
            // from the web. The column objects are changed in place before the whole component is
            // passed on.
            foreach (SiteListColumn column in columnDefaultValuesComponent.Columns)
            {
                switch (column.PropertyName)
                {
                    case "SITE_TITLE":
                        column.DefaultValue = csomWeb.Title;
                        break;
                    case "SITE_URLSEGMENTNAME":
                        // The default value becomes the last segment of the web's server-relative
                        // URL, as returned by UrlHelper.GetLastSegment.
                        column.DefaultValue = UrlHelper.GetLastSegment(csomWeb.ServerRelativeUrl);
                        break;
                    default:
                        // An unrecognised property name stops the whole step, so no default values
                        // are written for any column.
                        throw new ProvisioningException("Unknown '" + column.PropertyName + "' property name encountered for '" + column.Name + "' column during processing of a 'ColumnDefaultValues' component.");
                }
            }
            // The web's own Url is passed here, where the other steps pass the context's parent
            // URL.
            packageProcessor.CsomHelper.UpdateListColumnDefaultValues(csomWeb.Url, context.GetGenericSiteListForChildComponent(), columnDefaultValuesComponent, context);
            packageProcessor.IncrementUIProgress(context.ColumnDefaultValuesComponentList.Count, ProgressType.LogIncrement);
        }
        /// <summary>
        /// Applies the component's calculated-column settings to the target list through
        /// CsomHelper. Progress moves by the size of the calculated-columns component list.
        /// </summary>
        private static void SetCalculatedColumns(PackageProcessor packageProcessor, PackageContext context)
        {
            if (context.ContainsCalculatedColumnsComponent() == false)
            {
                return;
            }
            packageProcessor.UpdateUIMessage("Setting Calculated Columns", ProgressType.UpdateMessage);
            packageProcessor.CsomHelper.UpdateListCalculatedColumns(context.GetSiteListParentUrl(), context.GetGenericSiteListForChildComponent(), context.GetCalculatedColumnsComponent(), context);
            packageProcessor.IncrementUIProgress(context.CalculatedColumnsComponentList.Count, ProgressType.LogIncrement);
        }
        /// <summary>
        /// Marks the columns listed in the required-columns components as required on the target
        /// list, then advances progress by their count.
        /// </summary>
        private static void SetRequiredColumns(PackageProcessor packageProcessor, PackageContext context)
        {
            if (context.ContainsRequiredColumnsComponents() == false)
            {
                return;
            }
            packageProcessor.UpdateUIMessage("Setting Required Columns", ProgressType.UpdateMessage);
            packageProcessor.CsomHelper.UpdateListRequiredColumns(context.GetSiteListParentUrl(), context.GetGenericSiteListForChildComponent(), context.GetRequiredColumnsComponents());
            packageProcessor.IncrementUIProgress(context.RequiredColumnsComponentList.Count, ProgressType.LogIncrement);
        }
        /// <summary>
        /// Hides the columns listed in the hide-columns components through CsomHelper, then
        /// advances progress by their count.
        /// </summary>
        private static void HideContentTypeColumns(PackageProcessor packageProcessor, PackageContext context)
        {
            if (context.ContainsHideColumnsComponents() == false)
            {
                return;
            }
            packageProcessor.UpdateUIMessage("Hiding Columns", ProgressType.UpdateMessage);
            packageProcessor.CsomHelper.UpdateListHideColumns(context.GetSiteListParentUrl(), context.GetGenericSiteListForChildComponent(), context.GetHideColumnsComponents(), context);
            packageProcessor.IncrementUIProgress(context.HideColumnsComponentList.Count, ProgressType.LogIncrement);
        }
    }
}
