/*
 * Root of a list's content tree, adding a content ID, a payload type and an overwrite flag to the
 * base node. GetPayloadFileDefinitions collects every payload file named in the tree and pairs
 * each with the root's payload type, so nested nodes never carry a type of their own.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.PnpCore.Domain.MV
{
    public class SiteListContents : SiteListContentBaseItem
    {
        public readonly string GlobalContentID;
        public readonly bool Overwrite;
        public readonly RallaVik.DMF.PnpCore.Domain.Common.PayloadType RootLevel_PayloadType;
        public SiteListContents(string globalContentID, string name, RallaVik.DMF.PnpCore.Domain.Common.PayloadType payloadType, string payload) : base(name, payload)
        {
            GlobalContentID = globalContentID;
            // Overwrite is true only for the Configuration payload type; every other type leaves
            // it false.
            Overwrite = payloadType == RallaVik.DMF.PnpCore.Domain.Common.PayloadType.Configuration;
            RootLevel_PayloadType = payloadType;
        }


        /// <summary>
        /// The root's own payload comes first, then the rest depth-first, with each node's folders
        /// visited before its document sets. Nodes without a payload file add nothing but are still
        /// descended.
        /// </summary>
        public List<PayloadDefinition> GetPayloadFileDefinitions()
        {
            List<PayloadDefinition> payloads = new List<PayloadDefinition>();
            if (HasPayloadFile())
            {
                payloads.Add(new PayloadDefinition(RootLevel_PayloadType, PayloadFile));
            }
            GetInnerPayloadFileDefinitions(this, payloads);
            return payloads;
        }
        private void GetInnerPayloadFileDefinitions(SiteListContentBaseItem item, List<PayloadDefinition> payloads)
        {
            foreach (SiteListContentFolder folderEntry in item.Folders.Values)
            {
                if (folderEntry.HasPayloadFile())
                {
                    payloads.Add(new PayloadDefinition(RootLevel_PayloadType, folderEntry.PayloadFile));
                }
                GetInnerPayloadFileDefinitions(folderEntry, payloads);
            }
            foreach (SiteListContentDocumentSet documentSetEntry in item.DocumentSets.Values)
            {
                if (documentSetEntry.HasPayloadFile())
                {
                    payloads.Add(new PayloadDefinition(RootLevel_PayloadType, documentSetEntry.PayloadFile));
                }
                GetInnerPayloadFileDefinitions(documentSetEntry, payloads);
            }
        }

    }
}
