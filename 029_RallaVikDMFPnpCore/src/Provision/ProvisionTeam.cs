using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Progress;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.Shared.Domain.Response;
using RallaVik.Solutions.Provisioning.Shared.Domain.TM;
using System;
using System.Collections.Generic;

namespace RallaVik.DMF.PnpCore.Provision
{
    /// <summary>
    /// Creates the Microsoft Team (with its group and site collection) through Graph, joins the
    /// team site to the hub site when one is given, and reports the team site.
    /// </summary>
    internal static class ProvisionTeam
    {
        internal static void Execute(PackageProcessor packageProcessor, PackageContext context, List<ResultComponent> resultComponents)
        {
            if (!context.ContainsTeamsComponent())
            {
                return;
            }

            context.DiagnosticsAddMinorDivider();
            context.DiagnosticsAppendLine("Create Team");
            packageProcessor.UpdateUIMessage("Creating Team", ProgressType.UpdateMessage);
            TmTeam team = context.GetTeam();
            try
            {
                GraphHelper graphHelper = new GraphHelper(packageProcessor.HttpClientFactory.CreateGraphClient(context.WebApplicationUrl));
                string teamId = graphHelper.CreateTeam(team, context);
                // The team's site collection appears some time after the team, hence the retries.
                string teamUrl = RetryHelper.Execute(() => graphHelper.GetTeamSiteCollectionUrl(teamId, context), 10, true);
                context.SetCreatedTeamUrl(teamUrl);
                if (team.HasHubSiteUrl())
                {
                    string adminUrl = SharePointHelper.GetOffice365SharePointAdminUrl(context.WebApplicationUrl);
                    RetryHelper.Execute(() => packageProcessor.CsomHelper.AddSiteToHubSite(adminUrl, teamUrl, team.HubSiteUrl, context), 10, true);
                }

                resultComponents.Add(new ResultComponent()
                {
                    ComponentAsString = nameof(ProvisionedComponentType.Team),
                    Url = teamUrl,
                    ComponentTypes = ProvisionedComponentType.Team,
                    ProvisionedComponents = new List<IProvisionedComponent>()
                    {
                        new ProvisionedComponent() { ComponentType = ProvisionedComponentType.Team, Url = teamUrl, NonGuidId = teamId }
                    }
                });
            }
            catch (ResponseWarningException)
            {
                throw;
            }
            catch (Exception ex)
            {
                throw new ProvisioningException("Provisioning halted. Failed to create the team. " + ex.Message, ex);
            }

            packageProcessor.IncrementUIProgress(context.TeamsComponentList.Count, ProgressType.LogIncrement);
        }
    }
}
