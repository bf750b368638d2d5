/*
 * Callback contract for IRegistryServices sessions: one-way notifications of server and user
 * option changes, with extra serializable types supplied by BaseKnownTypes.GetKnownTypes.
 */
namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    using System.ServiceModel;

    [ServiceKnownType("GetKnownTypes", typeof(BaseKnownTypes))]
    [ServiceContract]
    public interface IRegistryCallbacks
    {
        #region Functions
        [OperationContract(IsOneWay = true)]
        void ServersUpdated();

        [OperationContract(IsOneWay = true)]
        void UserOptionsChanged(UserOptions newoptions);
        #endregion Functions
    }
}
