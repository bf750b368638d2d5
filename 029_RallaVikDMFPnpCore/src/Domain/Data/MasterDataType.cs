/*
 * Kinds of master data: menu, menu filtering and package processing.
 */
namespace RallaVik.DMF.PnpCore.Domain.Data
{
    public enum MasterDataType
    {
        Menu = 1,
        MenuFiltering = 2,
        PackageProcessing = 3
    }
}
