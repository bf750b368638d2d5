/*
 * Pairs a property name of a mail item with the internal name of a list column, and supplies a
 * default set of such pairs. Both members are data members, so a list of mappings can be sent or
 * stored through a data contract serializer. The flag passed to GetDefaultMapping chooses between
 * two column-name families that differ only by an "mv" prefix.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace RallaVik.DMF.ServiceTypes
{
    [DataContract]
    public class FieldMapping
    {
        [DataMember]
        public string PropertyName { get; set; }

        [DataMember]
        public string FieldName { get; set; }

        /// <summary>
        /// Builds a new list of 17 pairs on each call, so callers may edit it freely. With
        /// withMvPrefix true, AttachmentCount maps to mvAttach_x0020_Count, and with false it maps
        /// to Attach_x0020_Count. The _x0020_ sequences are SharePoint's encoding of a space in an
        /// internal column name.
        /// </summary>
        public static IList<FieldMapping> GetDefaultMapping(bool withMvPrefix)
        {
            // A property can appear more than once. SenderName also fills mvAuthor and
            // ConversationTopic also fills Title, and those two column names stay the same
            // whichever way the flag is set.
            return new List<FieldMapping>
            {
                new FieldMapping {PropertyName = "AttachmentCount", FieldName = withMvPrefix ? "mvAttach_x0020_Count" : "Attach_x0020_Count"},
                new FieldMapping {PropertyName = "AttachmentNames", FieldName = withMvPrefix ? "mvAttachment_x0020_Names" : "Attachment_x0020_Names"},
                new FieldMapping {PropertyName = "BCC", FieldName = withMvPrefix ? "mvBCC" : "BCC"},
                new FieldMapping {PropertyName = "CC", FieldName = withMvPrefix ? "mvCC" : "CC"},
                new FieldMapping {PropertyName = "ClientSubmitTime", FieldName = withMvPrefix ? "mvSentOn" : "SentOn"},
                new FieldMapping {PropertyName = "ConversationTopic", FieldName = withMvPrefix ? "mvConversationTopic" : "ConversationTopic"},
                new FieldMapping {PropertyName = "CreationTime", FieldName = withMvPrefix ? "mvOriginal_x0020_Created" : "Original_x0020_Created"},
                new FieldMapping {PropertyName = "Importance", FieldName = withMvPrefix ? "mvImportance" : "Importance"},
                new FieldMapping {PropertyName = "MessageId", FieldName = withMvPrefix ? "mvMessageID" : "MessageID"},
                new FieldMapping {PropertyName = "MessageDeliveryTime", FieldName = withMvPrefix ? "mvReceivedTime" : "ReceivedTime"},
                new FieldMapping {PropertyName = "ModificationTime", FieldName = withMvPrefix ? "mvOriginal_x0020_Modified" : "Original_x0020_Modified"},
                new FieldMapping {PropertyName = "SenderName", FieldName = withMvPrefix ? "mvFrom" : "From"},
                new FieldMapping {PropertyName = "SenderName", FieldName = "mvAuthor"},
                new FieldMapping {PropertyName = "Sensitivity", FieldName = withMvPrefix ? "mvSensitivity" : "Sensitivity"},
                new FieldMapping {PropertyName = "ConversationTopic", FieldName = "Title"},
                new FieldMapping {PropertyName = "Subject", FieldName = withMvPrefix ? "mvOriginal_x0020_FileName" : "Original_x0020_FileName"},
                new FieldMapping {PropertyName = "To", FieldName = withMvPrefix ? "mvTo" : "To"}
            };
        }
    }
}
