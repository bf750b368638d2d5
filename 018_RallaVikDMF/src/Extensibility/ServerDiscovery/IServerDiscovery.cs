/*
 * Declares COM-visible discovery settings: the discovery result, a footer text, and settable async
 * delegates for completion, errors and advanced options. The error delegate receives the
 * Exception.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading.Tasks;

namespace RallaVik.DMF.Extensibility.ServerDiscovery
{
    [ComVisible(true)]
    [Guid("8102B5C9-BEEE-444C-A13A-E7EF6B939506")]
    public interface IServerDiscovery
    {
        IDiscoveryInfo DiscoveryInfo { get; }
        string WelcomeFooterText { get; set; }

        Func<Task> CompleteAction { get; set; }
        Func<Exception, Task> ErrorAction { get; set; }
        Func<Task> AdvancedOptionsAction { get; set; }
    }
}
