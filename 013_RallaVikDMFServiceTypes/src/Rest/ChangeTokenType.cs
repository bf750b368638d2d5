/*
 * Scopes of a change token, numbered 0 to 3 from broadest to narrowest.
 */
namespace RallaVik.DMF.ServiceTypes.Rest
{
    // https://msdn.microsoft.com/en-us/library/microsoft.sharepoint.client.changequery.aspx
    public enum ChangeTokenType
    {
        ContentDatabase = 0,
        SiteCollection = 1,
        Site = 2,
        List = 3,
    }
}
