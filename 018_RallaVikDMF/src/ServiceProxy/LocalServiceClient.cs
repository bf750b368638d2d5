/*
 * Creates, once in the static constructor, the shared proxy for the no-callback local service
 * contract from the PipeDMFCache address and a CheckReady delegate.
 */
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using System.Diagnostics;

namespace RallaVik.DMF.ServiceProxy
{
    public static class LocalServiceClient
    {
        public static ServiceProxy<ILocalDMFServiceNoCallBack> LocalServiceNoCallback { get; }

        static LocalServiceClient()
        {
            LocalServiceNoCallback = new ServiceProxy<ILocalDMFServiceNoCallBack>(LocalServiceChannel.GetAddress("PipeDMFCache"), proxy => proxy.CheckReady());
        }
    }
}
