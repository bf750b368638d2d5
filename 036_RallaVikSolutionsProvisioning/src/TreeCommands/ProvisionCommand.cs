using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Domain;

namespace RallaVik.Solutions.Provisioning.TreeCommands
{
    /// <summary>
    /// What the newer tree commands share under the Provision root: the CSOM helper of their
    /// permission checks, signed in through DMF.
    /// </summary>
    public static class ProvisionCommand
    {
        public static CsomHelper CsomHelper { get; } = new CsomHelper(new DmfClientContextFactory());
    }
}
