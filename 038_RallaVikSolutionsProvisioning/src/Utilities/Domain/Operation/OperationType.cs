/*
 * Kinds of operation to run, ranging from batch, config and Excel file handling to creating or
 * extending site collections, sites, libraries, teams, channels and document sets.
 */
namespace RallaVik.Solutions.Provisioning.Utilities.Domain.Operation
{
    public enum OperationType
    {
        BatchFile,
        CheckConfig,
        DeployConfig,
        ExcelFile,
        CreateSiteCollection,
        AddToSiteCollection,
        CreateSite,
        AddToSite,
        CreateLibrary,
        AddToLibrary,
        CreateTeam,
        CreateChannel,
        CreateDocumentSet,
    }
}
