/*
 * Creates a subsite when the package has a site component, and records it as a result. CreateSite
 * picks a default or custom subsite definition, creates it under the parent URL through
 * CsomHelper, and stores the subsite URL in the context. Execute then reads that URL back to fetch
 * the web and reports its URL and Id.
 */
using RallaVik.DMF.PnpCore.Domain.Progress;
using Microsoft.SharePoint.Client;
using System;
using System.Linq;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Helpers;
using Newtonsoft.Json;
using RallaVik.DMF.PnpCore.Domain.Response;
using RallaVik.Solutions.Provisioning.Shared.Domain.Response;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using System.Collections.Generic;

namespace RallaVik.DMF.PnpCore.Provision
{
	internal static class ProvisionSite
	{
		internal static void Execute(PackageProcessor packageProcessor, PackageContext context, List<ResultComponent> resultComponents)
		{
			// Note.
			// Web/Subsite/RootWeb/RootsSite/Web?
			// Alot of confusion about that. Let's get access to the Winter 2016 Service Pack documentation.

			if (context.ContainsSiteComponent())
			{
				CreateSite(packageProcessor, context);

				// Depends on CreateSite having set CreatedSiteUrl just above.
				var csomWeb = packageProcessor.CsomHelper.GetWeb(context.CreatedSiteUrl);
				resultComponents.Add(new ResultComponent()
				{
					ComponentAsString = "Site",
					Url = csomWeb.Url,
					ComponentTypes = ProvisionedComponentType.Site,
					ProvisionedComponents = new List<IProvisionedComponent>()
					{
						new ProvisionedComponent()
						{
							ComponentType = ProvisionedComponentType.Site,
							Url = csomWeb.Url,
							Id = csomWeb.Id
						}
					}
				});
				packageProcessor.IncrementUIProgress(context.Sites_ComponentList.Count, ProgressType.LogIncrement);
			}
		}
		
		private static void CreateSite(PackageProcessor packageProcessor, PackageContext packageContext)
		{
			/*
			 * [1] Try Create Subsite
			 */

			GenericSite subSite;

			if (packageContext.GetSitesComponent().IsDefault())
			{
				subSite = packageContext.GetDefaultSubSite(false);
			}
			else
			{
				subSite = packageContext.GetSubSite(false);
			}

			var parentUrl = packageContext.GetParentUrlForSiteComponent();

			packageProcessor.UpdateUIMessage("Creating Site", ProgressType.UpdateMessage);
			// The IsOffice365SharePoint check on the parent URL alone chooses the first flag
			// passed to the creation call.
			packageProcessor.CsomHelper.CreateSite(SharePointHelper.IsOffice365SharePoint(parentUrl), parentUrl, subSite, true, true, packageContext);

			// The stored URL comes from the subsite definition, not from the created web.
			packageContext.SetCreatedSiteUrl(subSite.Url);
		}
	}
}
