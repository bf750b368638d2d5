/*
 * Creates one shared proxy per local service contract the first time the class is used. Each proxy
 * is bound to a named pipe address from LocalServiceChannel.GetAddress and uses CheckReady as its
 * readiness probe. Helpers such as EdlsServiceClient, ListsServiceClient and FileTransferClient go
 * through these properties instead of building their own channels. The proxies live for the whole
 * process, and each call takes a channel from its proxy and then returns it or aborts it.
 */
using System.Diagnostics;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;

namespace RallaVik.DMF.ServiceProxy
{
    /// <summary>
    /// This client allows for the creation of a synchronous proxy channel to a WCF Named Pipe for a given service.
    /// </summary>
    public static class ServiceClient
    {
        public static ServiceProxy<IDMFService> LocalServiceProxy { get; }
        /// <summary>
        /// Uses the same PipeDMFRegistry address as RegistryServiceEvents, but with a contract that
        /// has no callbacks, so it opens plain channels instead of duplex ones.
        /// </summary>
        public static ServiceProxy<IRegistryServicesNoCallBack> RegistryServiceNoCallBack { get; }
        public static ServiceProxy<IPEFService> PEFService { get; }
        /// <summary>
        /// Uses the same PipeDMFServiceAsyncProxy address as DMFServiceEvents. FileTransferClient
        /// calls its RunOnChannelAsync, which does not retry and closes the channel after each
        /// awaited call.
        /// </summary>
        public static ServiceProxy<IDMFServiceAsync> LocalServiceAsync { get; }
        public static ServiceProxy<ITraceService> TraceService { get; }
        public static ServiceProxy<IDMFWebService> WebService { get; }
        public static ServiceProxy<IListsService> ListService { get; }
        public static ServiceProxy<IVersionsService> VersionsService { get; }
        public static ServiceProxy<IUDNService> UDNService { get; }
        public static ServiceProxy<ISearchService> SearchService { get; }
        public static ServiceProxy<IEdlsService> EdlsService { get; }
        public static ServiceProxy<ITelemetryService> TelemetryService { get; }

        /// <summary>
        /// The static constructor runs once. If any GetAddress call here throws, every later use of
        /// ServiceClient in the process fails with TypeInitializationException.
        /// </summary>
        static ServiceClient()
        {
            LocalServiceProxy = new ServiceProxy<IDMFService>(
                        LocalServiceChannel.GetAddress("PipeDMFServiceProxy"),
                        proxy => proxy.CheckReady());

            RegistryServiceNoCallBack = new ServiceProxy<IRegistryServicesNoCallBack>(
                LocalServiceChannel.GetAddress("PipeDMFRegistry"),
                proxy => proxy.CheckReady());

            PEFService = new ServiceProxy<IPEFService>(
                LocalServiceChannel.GetAddress("PEFServiceProxy"),
                proxy => proxy.CheckReady());

            LocalServiceAsync = new ServiceProxy<IDMFServiceAsync>(
                LocalServiceChannel.GetAddress("PipeDMFServiceAsyncProxy"),
                proxy => proxy.CheckReady());

            TraceService = new ServiceProxy<ITraceService>(
                LocalServiceChannel.GetAddress("PipeDMFTraceProxy"),
                proxy => proxy.CheckReady());

            WebService = new ServiceProxy<IDMFWebService>(
                LocalServiceChannel.GetAddress("PipeDMFWebServiceProxy"),
                proxy => proxy.CheckReady());

            ListService = new ServiceProxy<IListsService>(
                LocalServiceChannel.GetAddress("PipeListServiceProxy"),
                proxy => proxy.CheckReady());

            VersionsService = new ServiceProxy<IVersionsService>(
                LocalServiceChannel.GetAddress("PipeVersionServiceProxy"),
                proxy => proxy.CheckReady());

            UDNService = new ServiceProxy<IUDNService>(
                LocalServiceChannel.GetAddress("UDN"),
                proxy => proxy.CheckReady());

            SearchService = new ServiceProxy<ISearchService>(
                LocalServiceChannel.GetAddress("PipeSearchServiceProxy"),
                proxy => proxy.CheckReady());

            EdlsService = new ServiceProxy<IEdlsService>(
                LocalServiceChannel.GetAddress("Edls"),
                proxy => proxy.CheckReady());

            TelemetryService = new ServiceProxy<ITelemetryService>(
                LocalServiceChannel.GetAddress("PipeDMFTelemetryProxy"),
                proxy => proxy.CheckReady());
        }
    }
}
