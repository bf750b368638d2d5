/*
 * Imports a search configuration into the site the context names as the list parent, after writing
 * a diagnostics divider and message. Progress then advances by the number of search configuration
 * components. Nothing happens when no such component is present.
 */
using RallaVik.DMF.PnpCore.Domain.Progress;
using Microsoft.SharePoint.Client;
using System;
using System.Linq;
using RallaVik.DMF.PnpCore.Domain.Catalogue;

namespace RallaVik.DMF.PnpCore.Provision
{
	internal static class ProvisionSearchConfiguration
	{
		internal static void Execute(PackageProcessor packageProcessor, PackageContext context)
		{
			if (context.ContainsSearchConfigurationsComponent())
			{
				context.DiagnosticsAddMinorDivider();
				context.DiagnosticsAppendLine("Importing SearchConfiguration");
				packageProcessor.UpdateUIMessage("Importing SearchConfiguration", ProgressType.UpdateMessage);
				packageProcessor.CsomHelper.ImportSearchConfiguration(context.GetSiteListParentUrl(), context.Get_SearchConfigurations_Component());
				packageProcessor.IncrementUIProgress(context.SearchConfigurations_ComponentList.Count, ProgressType.LogIncrement);
			}
		}
	}
}
