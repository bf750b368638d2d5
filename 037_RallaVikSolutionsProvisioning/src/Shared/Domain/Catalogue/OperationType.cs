/*
 * Catalogue operation kinds. BatchFile is 0 and each later member counts up by one, so
 * CreateSiteListForumSubfolder is 16, and inserting a member shifts every value after it.
 */
namespace RallaVik.Solutions.Provisioning.Shared.Domain.Catalogue
{
    public enum OperationType
    {
        BatchFile = 0,
        CreateSiteCollection,
        AddToSiteCollection,
        CreateSite,
        AddToSite,
        CreateLibrary,
        AddToLibrary,
        CreateTeam,
        CreateChannel,
        CreateDocumentSet,
        UpgradeSiteCollection,
        AddSiteListView,
        AddWebFeature,
        RemoveWebFeature,
        AddWebApplicationFeature,
        RemoveWebApplicationFeature,
        CreateSiteListForumSubfolder
    }
}
