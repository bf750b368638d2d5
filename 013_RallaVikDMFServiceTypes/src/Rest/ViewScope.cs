/*
 * Four view scopes with fixed numbers 0 to 3; DefaultValue is 0, the enum default.
 */
namespace RallaVik.DMF.ServiceTypes.Rest
{
    // https://msdn.microsoft.com/en-us/library/microsoft.sharepoint.client.viewscope.aspx
    public enum ViewScope : int
    {
        DefaultValue = 0,
        Recursive = 1,
        RecursiveAll = 2,
        FilesOnly = 3,
    }
}
