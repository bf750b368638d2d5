/*
 * Declares a request-reply WCF contract whose parameters and results are types from the aliased
 * Web namespace, such as validation arguments, hold and compliance items, folder metadata and
 * business data fields.
 */
namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    using System;
    using System.Collections.Generic;
    using System.ServiceModel;

    using Web = RallaVik.SharePoint.WebServices.DMF.DMF;

    [ServiceContract(Namespace = "http://rallavik.com.au/localservices")]
    public interface IDMFWebService
    {
        [OperationContract]
        void CheckReady();

        /// <summary>
        /// Takes and returns the same ValidateItemsArg type, so the result comes back in the
        /// argument's shape.
        /// </summary>
        [OperationContract]
        Web.ValidateItemsArg ValidateItems(string url, Web.ValidateItemsArg arg);

        [OperationContract]
        List<Web.HoldItem> GetHoldsForFile(string siteURL);

        [OperationContract]
        Web.ComplianceItem GetComplianceData(string sFileURL);

        [OperationContract]
        List<Web.HoldItem> GetAvailableHolds(string siteURL);

        [OperationContract]
        Web.FolderMetadataInfo GetFolderDetails(string webUrl, string folderUrl, Guid listId, bool loadFieldDefaults);

        [OperationContract]
        List<Web.BusinessDataEntityField> GetBusinessDataEntityInstance(string webUrl, string systemInstance, string entityName, string entityIdentity);
    }
}
