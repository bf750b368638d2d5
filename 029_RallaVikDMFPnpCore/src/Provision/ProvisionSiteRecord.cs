/*
 * Ends site provisioning by writing a site record and then marking the site as provisioned. A
 * record is written only when the product short name is "O365G": "PWA" returns early and any other
 * name does nothing. The record is written by applying the "Application.SiteRecord" template to
 * the record list found in the web application, and a missing list is logged as an error rather
 * than thrown. The status step runs every time and sets the "IsProvisioned" token to "True".
 */
using RallaVik.DMF.PnpCore.Domain;
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Csom;
using RallaVik.DMF.PnpCore.Domain.PnP;
using RallaVik.DMF.PnpCore.Domain.Progress;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Interfaces;
using System;
using System.Collections.Generic;
namespace RallaVik.DMF.PnpCore.Provision
{
    internal static class ProvisionSiteRecord
    {
        internal static void Execute(PackageProcessor packageProcessor, PackageContext context)
        {
            CreateSiteRecord(packageProcessor, context);
            SetSiteProvisionedStatus(packageProcessor, context);
        }
        private static void CreateSiteRecord(PackageProcessor packageProcessor, PackageContext context)
        {
            if (packageProcessor.ProductShortName.Equals("PWA", StringComparison.OrdinalIgnoreCase))
            {
                return;
            }
            if (packageProcessor.ProductShortName.Equals("O365G", StringComparison.OrdinalIgnoreCase))
            {
                context.DiagnosticsAddMinorDivider();
                context.DiagnosticsAppendLine("Create Site Record");
                packageProcessor.UpdateUIMessage("Creating Site Record", ProgressType.UpdateMessage);
                if (context.ContainsSitePropertiesComponent() == false)
                {
                    // When no site-properties component was supplied, one is built so that the
                    // processor's site-properties XML logged below is available.
                    packageProcessor.BuildSitePropertiesComponent(false);
                }
                context.DiagnosticsAppendLine(packageProcessor.ComponentSitePropertiesXml.Trim());
                CreateSiteRecordInList(packageProcessor, context);
            }
        }
        private static void CreateSiteRecordInList(PackageProcessor packageProcessor, PackageContext context)
        {
            string siteRecordListName = packageProcessor.SiteRecordListName;
            context.DiagnosticsAppendLine("Site Record List: " + siteRecordListName);
            CsomList siteRecordCsomList = packageProcessor.CsomHelper.GetListByUrl(context.WebApplicationUrl, siteRecordListName);
            // A missing record list is logged as an error and execution returns normally, so
            // SetSiteProvisionedStatus still runs afterwards.
            if (siteRecordCsomList != null)
            {
                context.DiagnosticsAppendLine("Site Record list: '" + siteRecordCsomList.Url + "'");
                packageProcessor.ExecuteTemplate(packageProcessor.PayloadSourceDirectory, context.WebApplicationUrl, siteRecordCsomList.Url, SpScope.Site, "Web", "Application.SiteRecord", true, ProvisionedComponentType.ListItem, context);
            }
            else
            {
                context.LogError("Unable to update site record because the following platform type does not exist: '" + siteRecordListName + "'.", "ProvisionSiteRecord.CreateSiteRecordInList:" + siteRecordListName);
            }
        }
        /// <summary>
        /// Runs for every product name, including "PWA". It records the provisioned state only as a
        /// token, whose value is bool.TrueString ("True").
        /// </summary>
        private static void SetSiteProvisionedStatus(PackageProcessor packageProcessor, PackageContext context)
        {
            context.DiagnosticsAddMinorDivider();
            context.DiagnosticsAppendLine("Update Site Status");
            packageProcessor.UpdateUIMessage("Updating Site Status", ProgressType.UpdateMessage);
            TokenHelper.Add("IsProvisioned", bool.TrueString);
        }
    }
}
