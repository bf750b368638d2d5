/*
 * Declares the COM-visible batch of emails. SetEmailProperties receives email properties with
 * folder, store, namespace and tracking server. ProcessEmails returns IOutlookData records, and
 * its async form returns nothing but accepts a completion source. CreatePEFXML turns a list of
 * records into a string, and GetPEFXMLFields turns a tracking-tag XML string back into records.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.PEF
{
    [ComVisible(true)]
    [Guid("2BCCA72F-909A-4379-B693-5889F559ED91")]
    public interface IOutlookItems
    {
        object OlNamespace { get; set; }
        List<string> AutoDupCancelEntryIDs { get; set; }
        string FolderId { get; set; }
        string StoreId { get; set; }
        string OutgoingFieldCondition { get; set; }
        string IncomingFieldCondition { get; set; }
        IDictionary<string, string> AdditionalFields { get; set; }


        void SetEmailProperties(IList<IEmailProperties> emailProps, string folderId, object olNamespace, string storeId, string trackingServer, string predictiveFilingType);
        IList<IOutlookData> ProcessEmails(string fieldCondition, string trackingServer, string retainExistingPEFLocation, bool isAutomaticFiling);
        IList<IOutlookData> ItemData { get; set; }
        string CreatePEFXML(IList<IOutlookData> outlookItemData);
        IList<IOutlookData> GetPEFXMLFields(string trackingTagXML);
        IOutlookData InstantiateType(IEmailProperties emailProps, string trackingServer, string predictingFilingType);
        object Clone();

        IEnumerable<ISuggestedLocationProvider> SupportedSuggestedLocationProviders { get; }

        /// <summary>
        /// Here and in ProcessEmails, retainExistingPEFLocation is passed as a string, though
        /// IOutlookData exposes it as a bool.
        /// </summary>
        void ProcessEmailsAsync(string fieldCondition, string trackingServer, string retainExistingPEFLocation,
            bool isAutomaticFiling, IRemoteTaskCompletionSource tcs = null);
    }
}
