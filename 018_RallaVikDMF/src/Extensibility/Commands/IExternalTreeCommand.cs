using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Commands
{
    /// <summary>
    /// A tree command that is also its own definition, so a plug-in class can be exported as an
    /// IExternalTreeCommandDefinition.
    /// </summary>
    [ComVisible(true)]
    public interface IExternalTreeCommand : IDMFTreeCommand, IExternalTreeCommandDefinition
    {
    }
}
