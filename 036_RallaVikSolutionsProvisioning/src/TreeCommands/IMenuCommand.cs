/*
 * Extends the external tree command contract so each command also reports a policy setting name.
 */
using RallaVik.DMF.Extensibility.Commands;

namespace RallaVik.Solutions.Provisioning.TreeCommands
{
    public interface IMenuCommand : IExternalTreeCommand
    {
        string GetPolicySettingName();
    }
}
