/*
 * Creates a site collection through the admin URL derived from the context's web application URL.
 * It then validates the new site collection, adds administrators, joins it to a hub site, and
 * reports the result. These steps must run in this order: CreateSiteCollection stores the created
 * URL in the context, and both validation and the final read-back use that stored URL.
 * Administrator and hub calls go through the retry helper one at a time, each with its own
 * diagnostics line.
 */
using RallaVik.DMF.PnpCore.Domain.Progress;
using System;
using System.Collections.Generic;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Helpers;
using Newtonsoft.Json;
using RallaVik.DMF.PnpCore.Domain.Response;
using RallaVik.Solutions.Provisioning.Shared.Domain.Response;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.DMF.PnpCore.Validate;
using RallaVik.DMF.PnpCore.Domain.Catalogue;

namespace RallaVik.DMF.PnpCore.Provision
{
	internal static class ProvisionSiteCollection
	{
		internal static void Execute(PackageProcessor packageProcessor, PackageContext context, List<ResultComponent> resultComponents)
		{
			if (context.ContainsSiteCollectionComponent())
			{
				context.DiagnosticsAddMinorDivider();
				context.DiagnosticsAppendLine("Create Site Collection");

				packageProcessor.UpdateUIMessage("Creating Site Collection", ProgressType.UpdateMessage);
				var genericSiteCollection = context.GetSiteCollection();
				var adminUrl = SharePointHelper.GetOffice365SharePointAdminUrl(context.WebApplicationUrl);
				// The same admin URL is shared by the creation, administrator and hub calls.
				CreateSiteCollection(packageProcessor, context, genericSiteCollection, adminUrl);
				ValidateSiteCollection.ValidateCreatedSiteCollection(packageProcessor, context, context.CreatedSiteCollectionUrl);
				AddAdministrators(packageProcessor, context, genericSiteCollection, adminUrl);
				AddToHubSite(packageProcessor, context, genericSiteCollection, adminUrl);

				// The reported URL and Id come from the live site collection rather than from the
				// definition.
				var csomSiteCollection = packageProcessor.CsomHelper.GetSiteCollection(context.CreatedSiteCollectionUrl);
				resultComponents.Add(new ResultComponent()
				{
					ComponentAsString = "SiteCollection",
					Url = csomSiteCollection.Url,
					ComponentTypes = ProvisionedComponentType.SiteCollection,
					ProvisionedComponents = new List<IProvisionedComponent>()
					{
						new ProvisionedComponent()
						{
							ComponentType = ProvisionedComponentType.SiteCollection,
							Url = csomSiteCollection.Url,
							Id = csomSiteCollection.Id
						}
					}
				});
				// Progress advances by the count of site collection components, even though a
				// single site collection is created here.
				packageProcessor.IncrementUIProgress(context.SiteCollectionsComponentList.Count, ProgressType.LogIncrement);
			}
		}
	
		private static void CreateSiteCollection(PackageProcessor packageProcessor, PackageContext packageContext, GenericSiteCollection genericSiteCollection, string adminUrl)
		{
			packageContext.DiagnosticsAppendLineIndented(System.Reflection.MethodBase.GetCurrentMethod().Name + "(adminUrl='" + adminUrl + "',genericSiteCollection.Url='" + genericSiteCollection.Url + "')");
			packageProcessor.CsomHelper.CreateSiteCollection(adminUrl, genericSiteCollection, packageContext);
			// Set only after the creation call returns, so a failed creation leaves
			// CreatedSiteCollectionUrl unchanged.
			packageContext.SetCreatedSiteCollectionUrl(genericSiteCollection.Url);
		}

		/// <summary>
		/// Skipped when the definition reports no administrator. Otherwise each administrator is
		/// added by decoded login name in its own retried call, so an exception escaping the retry
		/// helper stops the remaining administrators.
		/// </summary>
		private static void AddAdministrators(PackageProcessor packageProcessor, PackageContext packageContext, GenericSiteCollection genericSiteCollection, string adminUrl)
		{
			if (genericSiteCollection.HasAdministrator())
			{
				foreach (var administrator in genericSiteCollection.Administrators)
				{
					packageContext.DiagnosticsAppendLineIndented(System.Reflection.MethodBase.GetCurrentMethod().Name + "(adminUrl='" + adminUrl + "',genericSiteCollection.Url='" + genericSiteCollection.Url + "',genericSiteCollection.Administrator.DecodedLoginName='" + administrator.DecodedLoginName + "')");
					RetryHelper.Execute(() =>
					{
						packageProcessor.CsomHelper.AddSiteCollectionAdministrator(
							adminUrl,
							genericSiteCollection.Url,
							administrator.DecodedLoginName);
					}, 10, true);
				}
			}
		}
		
		/// <summary>
		/// Runs only when the definition has a hub site URL. The hub is addressed by that URL, and
		/// the new site collection by its definition URL.
		/// </summary>
		private static void AddToHubSite(PackageProcessor packageProcessor, PackageContext packageContext, GenericSiteCollection genericSiteCollection, string adminUrl)
		{
			if (genericSiteCollection.HasHubSiteUrl())
			{
				packageContext.DiagnosticsAppendLineIndented(System.Reflection.MethodBase.GetCurrentMethod().Name + "(adminUrl='" + adminUrl + "',genericSiteCollection.Url='" + genericSiteCollection.Url + ",hubSiteUrl='" + genericSiteCollection.HubSiteUrl + "'");
				RetryHelper.Execute(() =>
				{
					packageProcessor.CsomHelper.AddSiteToHubSite(
							adminUrl,
							genericSiteCollection.Url,
							genericSiteCollection.HubSiteUrl,
							packageContext);
				}, 10, true);
			}
		}
	}
}
