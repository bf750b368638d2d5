/*
 * Object kinds as the server numbers them, plus -1, which lies outside that range.
 */
namespace RallaVik.DMF.ServiceTypes.Rest
{
    // https://msdn.microsoft.com/en-us/library/microsoft.sharepoint.client.fsobjtype.aspx
    public enum FSObjType
    {
        Unknown = -1, // our internal constant
        File = 0,
        Folder = 1,
    }
}
