using System;
using System.Collections.Generic;
using System.Linq;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Static constants for PropertyExtractionFramework configuration keys,
    /// reserved placeholder IDs, and property name constants.
    /// </summary>
    public static class PEFConstants
    {
        /// <summary>
        /// List Full URL placeholder value that will be replaced with the actual list URL during property processing.
        /// </summary>
        public const string LIST_FULL_URL = "ListFullUrl";

        /// <summary>
        /// Display names of the library.
        /// </summary>
        public const string LIBRARY_NAME = "LibraryName";

        /// <summary>
        /// URL display name of the library.
        /// </summary>
        public const string URL_DISPLAY_NAME = "UrlDisplayName";

        /// <summary>
        /// Web app URL placeholder value.
        /// </summary>
        public const string WEB_APP_URL = "WebAppUrl";

        // Email Property Names
        /// <summary>
        /// To.
        /// </summary>
        public const string TO = "To";

        /// <summary>
        /// SMTP To address.
        /// </summary>
        public const string SMTP_TO = "SmtpTo";

        /// <summary>
        /// From.
        /// </summary>
        public const string FROM = "From";

        /// <summary>
        /// SMTP From address.
        /// </summary>
        public const string SMTP_FROM = "SmtpFrom";

        /// <summary>
        /// Email subject.
        /// </summary>
        public const string SUBJECT = "Subject";

        /// <summary>
        /// Tag ID.
        /// </summary>
        public const string TAG_ID = "TagId";

        /// <summary>
        /// Conversation ID.
        /// </summary>
        public const string CONVERSATION_ID = "ConversationId";

        /// <summary>
        /// Conversation topic.
        /// </summary>
        public const string CONVERSATION_TOPIC = "ConversationTopic";

        /// <summary>
        /// Create date.
        /// </summary>
        public const string CREATE_DATE = "CreateDate";

        /// <summary>
        /// Received date.
        /// </summary>
        public const string RECEIVED_DATE = "ReceivedDate";

        /// <summary>
        /// Sent date.
        /// </summary>
        public const string SENT_DATE = "SentDate";

        /// <summary>
        /// PEF type.
        /// </summary>
        public const string PEF_TYPE = "PEFType";

        /// <summary>
        /// Override tag value from recipients.
        /// </summary>
        public const string OVERRIDE_TAG = "OverrideTag";

        /// <summary>
        /// Configuration key that determines whether existing PEF locations should be retained.
        /// </summary>
        public const string RETAIN_EXISTING_PEF_LOCATION = "RetainExistingPEFLocation";

        /// <summary>
        /// Row GUID of the item.
        /// </summary>
        public const string ROW_GUID = "RowGuid";

        /// <summary>
        /// Configuration key that determines whether invalid tag locations should be replaced.
        /// </summary>
        public const string REPLACE_INVALID_TAG_LOCATION = "ReplaceInvalidTagLocation";
        

        // Attachment Property Names
        /// <summary>
        /// Email entry ID.
        /// </summary>
        public const string ENTRY_ID = "EntryId";

        /// <summary>
        /// Tag ID index.
        /// </summary>
        public const string TAG_ID_INDEX = "TagIdIndex";

        /// <summary>
        /// Item Index.
        /// </summary>
        public const string ITEM_INDEX = "ItemIndex";

        /// <summary>
        /// Existing tag ID.
        /// </summary>
        public const string EXISTING_TAG_ID = "ExistingTagId";

        /// <summary>
        /// New tag ID.
        /// </summary>
        public const string NEW_TAG_ID = "NewTagId";

        /// <summary>
        /// Existing tag.
        /// </summary>
        public const string EXISTING_TAG = "ExistingTag";

        /// <summary>
        /// Message.
        /// </summary>
        public const string MESSAGE = "Message";

        /// <summary>
        /// Condition.
        /// </summary>
        public const string CONDITION = "Condition";

        /// <summary>
        /// Draft.
        /// </summary>
        public const string DRAFT = "Draft";
    }
}
