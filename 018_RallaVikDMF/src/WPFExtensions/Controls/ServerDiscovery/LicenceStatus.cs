/*
 * A separate four-value licence status enum, distinct from Controls.LicenceStatus despite sharing
 * its name.
 */
namespace RallaVik.DMF.WPFExtensions.Controls.ServerDiscovery
{
    public enum LicenceStatus
    {
        Unknown,
        Unlicensed,
        Licensed,
        Expired
    }
}
