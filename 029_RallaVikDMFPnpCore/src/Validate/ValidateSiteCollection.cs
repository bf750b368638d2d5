/*
 * Runs pre-provisioning checks against a SharePoint site collection and stops provisioning by
 * throwing when a check fails. AllChecks runs three checks in order: whether the built-in taxonomy
 * columns load (only if the package uses term sets or taxonomy site columns), whether an existing
 * on-premises site collection already holds one of the listed library templates, and whether the
 * site collection's lists load. The target URL is a newly created site collection if there is one,
 * otherwise a newly created team, otherwise the root web of the item's site.
 */
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Shared.Domain.Response;
using System;
using System.Collections.Generic;
using System.Linq;

namespace RallaVik.DMF.PnpCore.Validate
{
    internal static class ValidateSiteCollection
    {
        /// <summary>
        /// Order matters, because an exception from one check prevents the later checks from
        /// running.
        /// </summary>
        internal static void AllChecks(PackageProcessor packageProcessor, PackageContext packageContext)
        {
            ValidateBuiltInTaxonomySiteColumns(packageProcessor, packageContext);
            ValidatePreExistingOnPremiseSiteCollection(packageProcessor, packageContext);
            ValidateSiteCollectionIsReady(packageProcessor, packageContext);
        }


        /// <summary>
        /// Wraps the CSOM load of the taxonomy columns in RetryHelper.Execute, so the attempt is
        /// governed by that helper and by the arguments 10 and true.
        /// </summary>
        internal static void ValidateCreatedSiteCollection(PackageProcessor packageProcessor, PackageContext context, string siteCollectionUrl)
        {
            RetryHelper.Execute(() =>
            {
                // if these columns cannot be loaded then then the site collection will not support the term set feature
                packageProcessor.CsomHelper.ValidateSiteCollectionBuiltInSiteColumns(siteCollectionUrl, s_taxonomySiteColumns, context);
            }, 10, true);
        }


        /// <summary>
        /// Each entry pairs a column's internal name with its display name.
        /// </summary>
        private static readonly List<GenericSiteColumn> s_taxonomySiteColumns = new List<GenericSiteColumn>{ new GenericSiteColumn("TaxKeyword", "Enterprise Keywords"),
            new GenericSiteColumn("TaxCatchAll", "Taxonomy Catch All Column"), new GenericSiteColumn("TaxCatchAllLabel", "Taxonomy Catch All Column1")};

        /// <summary>
        /// These templates are found on the site by InternalNameHashCode alone, so the Guid and
        /// number stored with them play no part in the check below.
        /// </summary>
        private static readonly List<GenericListTemplate> s_rallaVikCustomListTemplates = new List<GenericListTemplate> {new GenericListTemplate("RallaVikLibrary.stp", "RallaVik Library", 
            Guid.Parse("{00bfea71-e717-4e80-aa17-d0c71b360101}"), 101), new GenericListTemplate("RallaVikLibraryOneContentType.stp", "RallaVik Library - One Content Type", Guid.Parse("{00bfea71-e717-4e80-aa17-d0c71b360101}"), 101)};

        private static void ValidateBuiltInTaxonomySiteColumns(PackageProcessor packageProcessor, PackageContext packageContext)
        {
            // The check is skipped unless term sets are present, or site column components include
            // taxonomy columns.
            if (packageContext.ContainsTermSetsComponent() || (packageContext.ContainsSiteColumnsComponents() && packageContext.ContainsTaxonomySiteColumns()))
            {
                // Precedence: the created site collection URL wins, then the created team URL;
                // only if neither exists is the root web URL resolved over HTTP.
                var siteCollectionUrl = packageContext.CreatedSiteCollection() ? packageContext.CreatedSiteCollectionUrl 
                    : packageContext.CreatedTeam() ? packageContext.CreatedTeamUrl : SharePointHelper.GetRootWebUrl(packageProcessor.HttpClientHelper, packageContext.SpItem.GetSiteUrl());

                ValidateCreatedSiteCollection(packageProcessor, packageContext, siteCollectionUrl);
            }
        }


        private static void ValidatePreExistingOnPremiseSiteCollection(PackageProcessor packageProcessor, PackageContext context)
        {
            // Applies only to non-SharePoint Online versions and to pre-existing site collections,
            // so a collection the package created is never checked here.
            if (context.SharePointVersion != SpVersionType.SPOnline && !context.CreatedSiteCollection())
            {
                string siteCollectionUrl = SharePointHelper.GetRootWebUrl(packageProcessor.HttpClientHelper, context.SpItem.GetSiteUrl());

                // ToDictionary throws if two site templates share the same InternalNameHashCode.
                var spListTemplates = packageProcessor.CsomHelper.GetCustomListTemplates(siteCollectionUrl).ToDictionary(lt => lt.InternalNameHashCode, lt => lt);

                // RallaVik library will not have been uploaded as it will not be committed until the package has been provisioned
                foreach (var rallaVikListTemplate in s_rallaVikCustomListTemplates)
                {
                    // The first matching template throws, so at most one conflicting template is
                    // reported per run.
                    if (spListTemplates.ContainsKey(rallaVikListTemplate.InternalNameHashCode))
                    {
                        var spListTemplate = spListTemplates[rallaVikListTemplate.InternalNameHashCode];

                        throw new ResponseWarningException($"Sorry unable to proceed.\n" + 
                            $"The site collection contains the '{spListTemplate.Name}' list template which is not compatible with RallaVik Provisioner.");
                    }
                }
            }
        }


        /// <summary>
        /// Unlike the taxonomy check, this one always runs, and it resolves the URL with the same
        /// precedence.
        /// </summary>
        private static void ValidateSiteCollectionIsReady(PackageProcessor packageProcessor, PackageContext packageContext)
        {
            var siteCollectionUrl = packageContext.CreatedSiteCollection() ? packageContext.CreatedSiteCollectionUrl
                : packageContext.CreatedTeam() ? packageContext.CreatedTeamUrl : SharePointHelper.GetRootWebUrl(packageProcessor.HttpClientHelper, packageContext.SpItem.GetSiteUrl());


            // sometimes if you try to create site columns or content types to soon after the site has been provisioned then then get an exception
            RetryHelper.Execute(() =>
            {
                packageProcessor.CsomHelper.ValidateSiteCollectionListsCanBeLoaded(siteCollectionUrl, packageContext);
            }, 10, true);
        }
    }

}
