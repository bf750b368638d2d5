using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.PnP;
using RallaVik.DMF.PnpCore.Domain.Progress;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Helpers;
using System.Collections.Generic;
using System.Linq;

namespace RallaVik.DMF.PnpCore.Provision
{
    /// <summary>
    /// Applies the option's site columns to the site collection in two templates: first the
    /// columns (new calculated ones with a blank formula, so they can be made before the columns
    /// they refer to), then the calculated columns with their formulas.
    /// </summary>
    internal static class ProvisionSiteColumns
    {
        internal static void Execute(PackageProcessor packageProcessor, PackageContext context)
        {
            if (!context.ContainsSiteColumnsComponents())
            {
                return;
            }

            context.DiagnosticsAddMinorDivider();
            context.DiagnosticsAppendLine("Site Columns");

            string rootWebUrl = context.CreatedSiteCollection() ? context.CreatedSiteCollectionUrl
                : context.CreatedTeam() ? context.CreatedTeamUrl : SharePointHelper.GetRootWebUrl(packageProcessor.HttpClientHelper, context.SpItem.GetSiteUrl());
            HashSet<string> existingSiteColumnIds = new HashSet<string>(packageProcessor.CsomHelper.GetFields(rootWebUrl, context).Select(field => field.IdStringValueHashCode));
            var existingCalculatedSiteColumns = packageProcessor.CsomHelper.GetCalculatedFields(rootWebUrl, context);

            // Only the columns the site collection lacks are made, unless repairing.
            List<SiteColumn> siteColumnDefinitions = context.SiteColumnsComponentList.SelectMany(component => component.ToObjects()).ToList();
            List<SiteColumn> filteredSiteColumnDefinitions = context.IsRepair ? siteColumnDefinitions
                : siteColumnDefinitions.Where(siteColumn => !existingSiteColumnIds.Contains(siteColumn.IdMinusBracesHashCode())).ToList();

            var siteColumnParameters = new SiteColumnParameters(packageProcessor.CsomHelper, context.WebApplicationUrl, rootWebUrl);
            siteColumnParameters.SetContextParameters(filteredSiteColumnDefinitions);

            string siteColumnsXml = string.Concat(context.SiteColumnsComponentList.Select(component => component.ToXmlPruneExistingAndClea_NewCalculatedFields(existingCalculatedSiteColumns, context, filteredSiteColumnDefinitions)));
            ApplySiteColumns(packageProcessor, context, siteColumnParameters, siteColumnsXml, "SiteCollection_SiteColumns");

            string calculatedSiteColumnsXml = string.Concat(context.SiteColumnsComponentList.Select(component => component.ToXmlGetCalculatedFields(filteredSiteColumnDefinitions, context)));
            if (!string.IsNullOrWhiteSpace(calculatedSiteColumnsXml))
            {
                ApplySiteColumns(packageProcessor, context, siteColumnParameters, calculatedSiteColumnsXml, "SiteCollection_CalculatedSiteColumns");
            }

            packageProcessor.IncrementUIProgress(context.SiteColumnsComponentList.Count, ProgressType.LogIncrement);
        }

        private static void ApplySiteColumns(PackageProcessor packageProcessor, PackageContext context, SiteColumnParameters siteColumnParameters, string siteColumnsXml, string fileNameMinusExtension)
        {
            string xml = PnpTemplateHelper.AddParametersToXml(PnpTemplateHelper.AddSiteColumnsWrapperXml(siteColumnsXml), siteColumnParameters.ContextTemplateParameters);
            packageProcessor.ExecuteTemplate(SpScope.SiteCollection, xml, context.GetRootSiteBaseSiteTemplate(), "RootSite", fileNameMinusExtension, true, (int)Handlers.Fields, context);
        }
    }
}
