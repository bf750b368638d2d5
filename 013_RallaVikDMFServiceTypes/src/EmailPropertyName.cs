/*
 * Holds email property names as string constants, and each value equals its field name, so
 * nameof(EmailPropertyName.Subject) yields the same string as EmailPropertyName.Subject.
 */
namespace RallaVik.DMF.ServiceTypes
{
    public static class EmailPropertyName
    {
        public const string AttachmentCount = "AttachmentCount";
        public const string AttachmentNames = "AttachmentNames";
        /// <summary>
        /// BCC and CC are all upper case in both name and value, unlike the other names here.
        /// </summary>
        public const string BCC = "BCC";
        public const string CC = "CC";
        public const string ClientSubmitTime = "ClientSubmitTime";
        public const string ConversationTopic = "ConversationTopic";
        public const string CreationTime = "CreationTime";
        public const string Importance = "Importance";
        public const string MessageId = "MessageId";
        public const string MessageDeliveryTime = "MessageDeliveryTime";
        public const string ModificationTime = "ModificationTime";
        public const string SenderName = "SenderName";
        public const string Sensitivity = "Sensitivity";
        public const string Subject = "Subject";
        public const string To = "To";
    }
}
