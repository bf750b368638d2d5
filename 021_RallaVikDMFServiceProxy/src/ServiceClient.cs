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
        public static ServiceProxy<IRegistryServicesNoCallBack> RegistryServiceNoCallBack { get; }
        public static ServiceProxy<IPEFService> PEFService { get; }
        public static ServiceProxy<IDMFServiceAsync> LocalServiceAsync { get; }
        public static ServiceProxy<ITraceService> TraceService { get; }
        public static ServiceProxy<IDMFWebService> WebService { get; }
        public static ServiceProxy<IListsService> ListService { get; }
        public static ServiceProxy<IVersionsService> VersionsService { get; }
        public static ServiceProxy<IUDNService> UDNService { get; }
        public static ServiceProxy<ISearchService> SearchService { get; }
        public static ServiceProxy<IEdlsService> EdlsService { get; }
        public static ServiceProxy<ITelemetryService> TelemetryService { get; }

        static ServiceClient()
        {
            int sessionId = Process.GetCurrentProcess().SessionId;

            LocalServiceProxy = new ServiceProxy<IDMFService>(
                        string.Format("net.pipe://localhost/DMF{0}/PipeDMFServiceProxy", sessionId),
                        proxy => proxy.CheckReady());

            // Same pipe as RegistryServiceEvents, but through a contract without callbacks.
            RegistryServiceNoCallBack = new ServiceProxy<IRegistryServicesNoCallBack>(
                string.Format("net.pipe://localhost/DMF{0}/PipeDMFRegistry", sessionId),
                proxy => proxy.CheckReady());

            PEFService = new ServiceProxy<IPEFService>(
                string.Format("net.pipe://localhost/DMF{0}/PEFServiceProxy", sessionId),
                proxy => proxy.CheckReady());

            // Same pipe as DMFServiceEvents uses for callbacks, but here with a one-way contract.
            LocalServiceAsync = new ServiceProxy<IDMFServiceAsync>(
                string.Format("net.pipe://localhost/DMF{0}/PipeDMFServiceAsyncProxy", sessionId),
                proxy => proxy.CheckReady());

            TraceService = new ServiceProxy<ITraceService>(
                string.Format("net.pipe://localhost/DMF{0}/PipeDMFTraceProxy", sessionId),
                proxy => proxy.CheckReady());

            WebService = new ServiceProxy<IDMFWebService>(
                string.Format("net.pipe://localhost/DMF{0}/PipeDMFWebServiceProxy", sessionId),
                proxy => proxy.CheckReady());

            ListService = new ServiceProxy<IListsService>(
                string.Format("net.pipe://localhost/DMF{0}/PipeListServiceProxy", sessionId),
                proxy => proxy.CheckReady());

            VersionsService = new ServiceProxy<IVersionsService>(
                string.Format("net.pipe://localhost/DMF{0}/PipeVersionServiceProxy", sessionId),
                proxy => proxy.CheckReady());

            UDNService = new ServiceProxy<IUDNService>(
                string.Format("net.pipe://localhost/DMF{0}/UDN", sessionId),
                proxy => proxy.CheckReady());

            SearchService = new ServiceProxy<ISearchService>(
                string.Format("net.pipe://localhost/DMF{0}/PipeSearchServiceProxy", sessionId),
                proxy => proxy.CheckReady());

            EdlsService = new ServiceProxy<IEdlsService>(
                string.Format("net.pipe://localhost/DMF{0}/Edls", sessionId),
                proxy => proxy.CheckReady());

            TelemetryService = new ServiceProxy<ITelemetryService>(
                string.Format("net.pipe://localhost/DMF{0}/PipeDMFTelemetryProxy", sessionId),
                proxy => proxy.CheckReady());
        }
    }
}
