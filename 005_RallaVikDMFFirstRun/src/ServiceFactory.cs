using System;
using System.Diagnostics;
using System.ServiceModel;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes.ServiceContracts;

namespace RallaVik.DMF.FirstRun
{
    /// <summary>
    /// Builds a WCF client for the DMF registry service of the local service on this machine.
    /// </summary>
    internal static class ServiceFactory
    {
        internal static ChannelFactory<IRegistryServicesNoCallBack> CreateRegistryServicesNoCallBackClient()
        {
            // Binding (quotas and receive timeout at their maximums) and address come from the local service's
            // channel: a named pipe on Windows, net.tcp on the loopback address under Mono.
            var factory = new ChannelFactory<IRegistryServicesNoCallBack>(
                LocalServiceChannel.CreateBinding("http://vendor.example/localservices"),
                new EndpointAddress(LocalServiceChannel.GetAddress("PipeDMFRegistry")));
            LocalServiceChannel.SupportTaskOperations(factory.Endpoint);
            return factory;
        }
    }


}
