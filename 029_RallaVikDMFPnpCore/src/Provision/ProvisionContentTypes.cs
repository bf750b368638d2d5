/*
 * Applies content type definitions and then extra per-content-type settings for a package. Execute
 * runs the two steps in that order; each returns at once when the package lacks its component, and
 * each advances UI progress only after all its work has finished. Definitions go through one
 * site-collection template run, while the extra settings are applied one at a time through CSOM
 * against the root web.
 */
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Progress;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Helpers;
using System;
using System.Reflection;

namespace RallaVik.DMF.PnpCore.Provision
{

    internal static class ProvisionContentTypes  {

        internal static void Execute(PackageProcessor packageProcessor, PackageContext context)
        {
            
            CreateOrUpdateContentTypes(packageProcessor, context);

            AdditionalContentTypeSettings(packageProcessor, context);

        }

        private static void CreateOrUpdateContentTypes(PackageProcessor packageProcessor, PackageContext context)
        {
            if (!context.ContainsContentTypesComponent())
            {
                return;
            }

            context.DiagnosticsAddMinorDivider();
            context.DiagnosticsAppendLine("Content Types");

            // All content type definitions are applied as a single template at site collection
            // scope, based on the root site's base template.
            packageProcessor.ExecuteTemplate(SpScope.SiteCollection, context.Get_SiteCollection_ContentTypes_Xml(), context.GetRootSiteBaseSiteTemplate(), "RootSite", "SiteCollection_ContentTypes", true, 131072, context);
            packageProcessor.IncrementUIProgress(context.SiteContentTypesComponentList.Count, ProgressType.LogIncrement);
        }

        private static void AdditionalContentTypeSettings(PackageProcessor packageProcessor, PackageContext context)
        {
            if (!context.ContainsContentTypesAdditionalSettingsComponent())
            {
                return;
            }

            context.DiagnosticsAddMinorDivider();
            context.DiagnosticsAppendLine("Additional Content Type Settings");
            packageProcessor.UpdateUIMessage("Additional Content Type Settings", ProgressType.UpdateMessage);

            string parentUrlForSiteComponent = context.GetParentUrlForSiteComponent();
            // Resolved once before the loop, so every setting is applied to the same root web.
            string rootWebUrl = SharePointHelper.GetRootWebUrl(packageProcessor.HttpClientHelper, parentUrlForSiteComponent);
            foreach (var additionalSetting in context.GetContentTypesAdditionalSettingsComponents())
            {
                try
                {                    
                     packageProcessor.CsomHelper.UpdateContentTypesAdditionalSettings(rootWebUrl, additionalSetting, packageProcessor.PayloadSourceDirectory);
                }
                catch (Exception ex)
                {
                    // A Relaxed setting logs its error and the loop moves on to the next setting;
                    // any other processing type rethrows, which stops the remaining settings and
                    // skips the progress increment below.
                    if (additionalSetting.ProcessingType == ProcessingType.Relaxed)
                    {
                        context.DiagnosticsAppendLineIndented(String.Format("{0} error:RelaxedProcessing:SkippedContentTypeAdditionalSettings:{1}", MethodBase.GetCurrentMethod().Name, ex.Message));
                    }
                    else
                    {
                        throw;
                    }
                }
            }

            // Advances by the full size of SiteContentTypesAdditionalSettingsComponentList,
            // including any settings skipped under relaxed processing.
            packageProcessor.IncrementUIProgress(context.SiteContentTypesAdditionalSettingsComponentList.Count, ProgressType.LogIncrement);
        }

    }
}
