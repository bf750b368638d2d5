using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Commands
{
    /// <summary>
    /// A file list command that is also its own definition, so a plug-in class can be exported as an
    /// IExternalItemCommandDefinition.
    /// </summary>
    [ComVisible(true)]
    public interface IExternalItemCommand : IDMFItemCommand, IExternalItemCommandDefinition
    {
    }
}
