/*
 * Holds two four-part version strings as compile-time constants.
 */
namespace RallaVik.Solutions.Provisioning.Shared.Domain.Versions
{
    public struct PnpVersion
    {
        public const string August2018 = "3.0.1808.0";
        public const string March2020 = "3.19.2003.0";
    }
}
