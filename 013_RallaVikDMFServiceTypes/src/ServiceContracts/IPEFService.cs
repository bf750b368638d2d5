/*
 * Declares a WCF contract for tracking tags, suggested locations and email tags, plus logging and
 * user-defined tag settings, each addressed by a URL. Item lists travel as XML strings or string
 * arrays. Most results come back as strings, except GetUserDefinedTagSettings, which returns an
 * XElement.
 */
namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    using System.ServiceModel;
    using System.Xml.Linq;

    [ServiceContract(Namespace = "http://rallavik.com.au/localservices")]
    public interface IPEFService
    {
        #region tracking tag functions
        [OperationContract]
        string GetBulkSuggestedTrackingLocations(string url, string[] items);

        [OperationContract]
        string GetSuggestedLocations(string url, string itemsXml);

        [OperationContract]
        string CreateEmailTag(string url, string itemsXml);

        [OperationContract]
        string DeleteEmailTag(string url, string itemsXml);

        [OperationContract]
        string AddTrackingTag(string url, string trackingTagXML);

        [OperationContract]
        bool DeleteTrackingTag(string url, string tagId);

        [OperationContract]
        void CheckReady();

        /// <summary>
        /// The three logging operations are request-reply, so each log call waits for the service
        /// to answer.
        /// </summary>
        [OperationContract]
        void LogError(string message);

        [OperationContract]
        void LogInformation(string message);

        [OperationContract]
        void LogWarning(string message);

        [OperationContract]
        bool IsPathValid(string url);

        #endregion tracking tag functions

        #region user defined tracking tag functions
        [OperationContract]
        void SetUserDefinedTagSettings(string trackingServerUrl, string userPefXml);

        /// <summary>
        /// Takes the same userPefXml argument as SetUserDefinedTagSettings, while
        /// GetCustomTagPrefix returns only a plain string.
        /// </summary>
        [OperationContract]
        void SetCustomTagPrefix(string trackingServerUrl, string userPefXml);

        [OperationContract]
        XElement GetUserDefinedTagSettings(string trackingServerUrl);

        [OperationContract]
        string GetCustomTagPrefix(string trackingServerUrl);
        #endregion user defined tag functions
    }
}
