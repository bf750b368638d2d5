namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// The Azure cloud a SharePoint Online site and its sign-in endpoint belong to.
    /// </summary>
    public enum AzureCloudInstance
    {
        None,
        Public,
        China,
        Germany,
        USGovernment,
        AzureCloud = Public
    }
}
