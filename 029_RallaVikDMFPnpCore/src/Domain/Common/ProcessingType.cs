/*
 * Relaxed or strict processing, numbered from 1, so zero names no member.
 */
namespace RallaVik.DMF.PnpCore.Domain.Common
{
    public enum ProcessingType
    {
        Relaxed = 1,
        Strict = 2
    }
}
