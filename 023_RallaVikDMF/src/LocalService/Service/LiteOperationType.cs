/*
 * Enumerates check-out, discard and check-in operations with fixed integer values.
 */
namespace RallaVik.DMF.LocalService.Service
{
    public enum LiteOperationType
    {
        CheckOut = 0,
        DiscardCheckOut = 1,
        CheckIn = 2
    }
}
