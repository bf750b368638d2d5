/*
 * Declares the contract for predictive email filing over a batch of Outlook items. It holds the
 * session namespace, store id, per-direction field conditions and extra fields, and turns per-item
 * data into tracking XML and back.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.Extensibility.PEF
{
    [Flags]
    public enum PredictiveEmailFilingCondition
    {
        To, From, ConversationId
    }

    public interface IOutlookItems
    {
        object OlNamespace { get; set; }
        string StoreId { get; set; }
        string OutgoingFieldCondition { get; set; }
        string IncomingFieldCondition { get; set; }
        IDictionary<string, string> AdditionalFields { get; set; }

        void SetEmailProperties(IList<IEmailProperties> emailProps, string folderId, object olNamespace, string storeId, string trackingServer, string predictiveFilingType);

        IList<IOutlookData> ItemData { get; set; }

        /// <summary>
        /// CreatePEFXML and GetPEFXMLFields form an XML round trip over IOutlookData lists.
        /// </summary>
        string CreatePEFXML(IList<IOutlookData> outlookItemData);

        IList<IOutlookData> GetPEFXMLFields(string trackingTagXML);

        /// <summary>
        /// The completion source defaults to null, so callers may omit it.
        /// </summary>
        void ProcessEmailsAsync(string fieldCondition, string trackingServer, string retainExistingPEFLocation, bool isAutomaticFiling, IRemoteTaskCompletionSource tcs = null);
    }
}
