using System;
using System.Diagnostics;
using System.ServiceModel;
using System.ServiceModel.Channels;
using DMFRegistry = RallaVik.DMF.FirstRun.DMFRegistry;

namespace RallaVik.DMF.FirstRun
{
    /// <summary>
    /// Builds a WCF client for the DMF registry service over a named pipe on this machine.
    /// </summary>
    internal static class ServiceFactory
    {
        internal static DMFRegistry::RegistryServicesNoCallBackClient CreateRegistryServicesNoCallBackClient()
        {
            // Quotas and receive timeout are at their maximums, so large messages are not rejected
            // and idle channels are not closed.
            var binding = new NetNamedPipeBinding
            {
                Namespace = "http://vendor.example/localservices",
                MaxReceivedMessageSize = int.MaxValue,
                ReaderQuotas =
                {
                    MaxBytesPerRead = int.MaxValue,
                    MaxArrayLength = int.MaxValue,
                    MaxDepth = int.MaxValue,
                    MaxNameTableCharCount = int.MaxValue,
                    MaxStringContentLength = int.MaxValue
                },
                ReceiveTimeout = TimeSpan.MaxValue
            };

            var endpointAddress = new EndpointAddress("net.pipe://localhost/DMF" + Process.GetCurrentProcess().SessionId + "/PipeDMFRegistry");

            var client = new DMFRegistry::RegistryServicesNoCallBackClient(binding, endpointAddress);
            return client;
        }
    }


}
