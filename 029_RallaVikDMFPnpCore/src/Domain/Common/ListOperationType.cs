/*
 * Create or update a list; Create is 0, the enum default.
 */
namespace RallaVik.DMF.PnpCore.Domain.Common
{
    public enum ListOperationType
    {
        Create = 0,
        Update = 1
    }
}
