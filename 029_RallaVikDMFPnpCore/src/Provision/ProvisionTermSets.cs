using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.PnP;
using RallaVik.DMF.PnpCore.Domain.Progress;
using RallaVik.DMF.PnpCore.Domain.SP;

namespace RallaVik.DMF.PnpCore.Provision
{
    /// <summary>
    /// Applies the option's term groups and term sets as a PnP template on the site collection.
    /// </summary>
    internal static class ProvisionTermSets
    {
        internal static void Execute(PackageProcessor packageProcessor, PackageContext context)
        {
            if (!context.ContainsTermSetsComponent())
            {
                return;
            }

            context.DiagnosticsAddMinorDivider();
            context.DiagnosticsAppendLine("Term Sets");
            packageProcessor.ExecuteTemplate(SpScope.SiteCollection, context.GetTermSetsXml(), context.GetRootSiteBaseSiteTemplate(), "RootSite", "SiteCollection_TermSets", true, (int)Handlers.TermGroups, context);
            packageProcessor.IncrementUIProgress(context.TermSetsComponentList.Count, ProgressType.LogIncrement);
        }
    }
}
