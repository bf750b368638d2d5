/*
 * Payload source, either built in or from configuration, numbered from 1.
 */
namespace RallaVik.DMF.PnpCore.Domain.Common
{
    public enum PayloadType
    {
        BuiltIn = 1,
        Configuration = 2
    }
}
