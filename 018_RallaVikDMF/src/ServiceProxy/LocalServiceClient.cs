using RallaVik.DMF.ServiceTypes.ServiceContracts;
using System.Diagnostics;

namespace RallaVik.DMF.ServiceProxy
{
    public static class LocalServiceClient
    {
        public static ServiceProxy<ILocalDMFServiceNoCallBack> LocalServiceNoCallback { get; }

        /// <summary>
        /// Runs once, on first access, so every caller shares one proxy.
        /// </summary>
        static LocalServiceClient()
        {
            int sessionId = Process.GetCurrentProcess().SessionId;
            // Same DMF{session}/PipeDMFCache address as LocalServiceEvents, but on a contract
            // without callbacks.
            LocalServiceNoCallback = new ServiceProxy<ILocalDMFServiceNoCallBack>($"net.pipe://localhost/DMF{sessionId}/PipeDMFCache", proxy => proxy.CheckReady());
        }
    }
}
