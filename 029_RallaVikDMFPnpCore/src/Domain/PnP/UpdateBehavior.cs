/*
 * Overwrite or skip existing items; Overwrite is 0, the default.
 */
namespace RallaVik.DMF.PnpCore.Domain.PnP
{
    public enum UpdateBehavior
    {
        Overwrite = 0,
        Skip = 1
    }
}
