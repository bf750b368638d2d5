using RallaVik.DMF.PnpCore.Helpers;

namespace RallaVik.Solutions.Provisioning.Domain
{
    internal static partial class PermissionChecker
    {
        private static readonly CsomHelper _csomHelper;
    }
}
