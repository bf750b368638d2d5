/*
 * Declares a WCF search contract in which queries go in as XML strings and results return as a
 * string, a DataSet or string suggestions, each against a caller-given service path.
 */
namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    using System.Data;
    using System.ServiceModel;

    [ServiceContract(Namespace = "http://rallavik.com.au/localservices")]
    public interface ISearchService
    {
        [OperationContract]
        void CheckReady();

        [OperationContract]
        string[] GetQuerySuggestions(string servicepath, string queryXml);

        [OperationContract]
        string Query(string servicepath, string queryXml);

        [OperationContract]
        DataSet QueryEx(string servicepath, string queryXml);
    }
}
