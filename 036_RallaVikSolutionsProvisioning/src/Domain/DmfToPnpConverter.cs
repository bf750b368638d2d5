using RallaVik.DMF.Extensibility;
using RallaVik.DMF.PnpCore.Domain.SP;

namespace RallaVik.Solutions.Provisioning.Domain
{
    /// <summary>
    /// The provisioning engine's scope of a DMF tree item.
    /// </summary>
    public static class DmfToPnpConverter
    {
        public static SpScope ToPnpSpScope(TreeItemTypes itemType)
        {
            switch (itemType)
            {
                case TreeItemTypes.WebApplication: return SpScope.WebApplication;
                case TreeItemTypes.SiteCollection:
                case TreeItemTypes.HubSite: return SpScope.SiteCollection;
                case TreeItemTypes.Site: return SpScope.Site;
                case TreeItemTypes.Library: return SpScope.SiteList;
                case TreeItemTypes.DocumentSet: return SpScope.DocumentSet;
                case TreeItemTypes.Folder: return SpScope.Folder;
                default: throw new System.ArgumentOutOfRangeException(nameof(itemType), itemType, "No provisioning scope");
            }
        }
    }
}
