/*
 * Declares a WCF contract for writing trace messages at three levels (information, warning and
 * error), plus a CheckReady operation that returns nothing.
 */
namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    using System.ServiceModel;

    [ServiceContract(Namespace = "http://vendor.example/localservices")]
    public interface ITraceService
    {
        [OperationContract]
        void CheckReady();

        [OperationContract]
        void WriteInformation(string message);

        [OperationContract]
        void WriteWarning(string message);

        [OperationContract]
        void WriteError(string message);
    }
}
