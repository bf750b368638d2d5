namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    using System.Collections.Generic;
    using System.ServiceModel;
    using System.Threading.Tasks;

    /// <summary>DMF registry service interface for web client.</summary>
    /// <remarks>This interface serves the same purpose as the <see cref="IRegistryServices"/> interface, but is made 
    /// available to an unauthenticated web client, and so cannot offer event callback functions.</remarks>
    [ServiceKnownType("GetKnownTypes", typeof(BaseKnownTypes))]
    [ServiceContract(Namespace = "http://rallavik.com.au/localservices")]
    public interface IRegistryServicesNoCallBack
    {
        /// <summary>
        /// The same known-type list as IRegistryCallbacks applies here, so Server and UserOptions
        /// subtypes must be registered through BaseKnownTypes.
        /// </summary>
        [OperationContract]
        List<Server> GetServers();

        /// <summary>
        /// With no callback channel here, this call is how registry changes reach the clients that
        /// are subscribed through IRegistryServices.
        /// </summary>
        [OperationContract]
        void PublishLatestServers();

        [OperationContract]
        UserOptions GetUserOptions();

        /// <summary>
        /// The options are read from a path on the service's machine and are returned to the
        /// caller.
        /// </summary>
        [OperationContract]
        UserOptions ImportUserOptions(string path);

        [OperationContract]
        void SaveUserOptions(UserOptions options);

        [OperationContract]
        bool CheckReady();

        [OperationContract]
        void SetSearchSiteTreeConfig(string serverPath, string configdata);

        [OperationContract]
        string GetSearchSiteTreeConfig(string serverPath);

        /// <summary>
        /// This is exposed on the wire as SaveServers, because WCF drops the Async suffix from
        /// task-based operations.
        /// </summary>
        [OperationContract]
        Task SaveServersAsync(List<Server> servers);

        [OperationContract]
        ServerBuildType GetServerBuildType(string url);

        [OperationContract]
        void ReloadUserOptions();
    }
}
