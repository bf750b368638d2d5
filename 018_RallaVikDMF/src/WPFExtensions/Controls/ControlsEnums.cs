/*
 * Declares enums for licence checks, preview display state and tenant lookup. LicenceStatus and
 * TenantStatus start with Unknown, so an unset field of either type reads as Unknown.
 */
namespace RallaVik.DMF.WPFExtensions.Controls
{
    public enum LicenceStatus
    {
        Unknown,
        Unlicensed,
        Licensed,
        Expired,
        InvalidPath,
        PathNotFound,
        NoAccess,
        Evaluation
    }

    public enum PreviewDisplayType
    {
        None,
        Loading,
        Xps,
        Email,
        Web,
        Error
    }

    public enum TenantStatus
    {
        Unknown,
        Found,
        NotFound
    }
}
