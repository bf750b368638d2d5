/*
 * Activates site collection features from the context's features XML by running a template at site
 * collection scope, then checks the activation. Validation targets the site collection this
 * package created, or otherwise the root web of the item's site, and runs through the retry
 * helper. Progress advances only after both steps complete.
 */
using RallaVik.DMF.PnpCore.Domain.Progress;
using System;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Helpers;
using Newtonsoft.Json;
using RallaVik.DMF.PnpCore.Domain.Catalogue;

namespace RallaVik.DMF.PnpCore.Provision
{
	internal static class ProvisionSiteCollectionFeatures
	{
		internal static void Execute(PackageProcessor packageProcessor, PackageContext context)
		{
			if (context.ContainsSiteCollectionFeaturesComponents())
			{
				context.DiagnosticsAddMinorDivider();
				context.DiagnosticsAppendLine("Site Collection Features");

				ActivateSiteCollectionFeatures(packageProcessor, context);
				ValidateSiteCollectionFeatures(packageProcessor, context);
				
				packageProcessor.IncrementUIProgress(context.SiteCollectionFeaturesComponentList.Count, ProgressType.LogIncrement);
			}
		}
		
		private static void ActivateSiteCollectionFeatures(PackageProcessor packageProcessor, PackageContext context)
		{
			packageProcessor.ExecuteTemplate(
				SpScope.SiteCollection,
				context.GetSiteCollectionFeaturesXml(),
				context.GetRootSiteBaseSiteTemplate(),
				"RootSite",
				"SiteCollection_Features",
				true,
				16,
				context);
		}

		private static void ValidateSiteCollectionFeatures(PackageProcessor packageProcessor, PackageContext context)
		{
			// When this package created a site collection, its stored URL is used. Otherwise the
			// root web URL is resolved over HTTP from the item's site URL.
			var siteCollectionUrl = context.CreatedSiteCollection() ? context.CreatedSiteCollectionUrl : SharePointHelper.GetRootWebUrl(packageProcessor.HttpClientHelper, context.SpItem.GetSiteUrl());

			context.DiagnosticsAppendLineIndented(System.Reflection.MethodBase.GetCurrentMethod().Name + ":siteCollectionUrl='" + siteCollectionUrl + "'");

			RetryHelper.Execute(() =>
			{
				context.ValidateSiteCollectionFeatureActivation(siteCollectionUrl);
			}, 7, true);
		}
	}
}
