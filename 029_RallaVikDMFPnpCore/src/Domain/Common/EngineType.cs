/*
 * Chooses between the PnP and CSOM engines, numbered from 1.
 */
namespace RallaVik.DMF.PnpCore.Domain.Common
{
    public enum EngineType
    {
        PNP = 1,
        CSOM = 2
    }
}
