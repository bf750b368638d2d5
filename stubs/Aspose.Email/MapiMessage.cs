// Stand-in for Aspose.Email.Mapi (Aspose.Email is not to be used): loading a message throws NotSupportedException,
// as no message is read; the members are those the callers read.
using System;
using System.Collections.Generic;
using System.IO;

namespace Aspose.Email.Mapi
{
    public class MapiMessage : IDisposable
    {
        public static MapiMessage Load(string fileName) => throw NotAvailable();

        public static MapiMessage Load(Stream stream) => throw NotAvailable();

        public static MapiMessage FromMailMessage(MailMessage message) => throw NotAvailable();

        public string Subject { get; set; }
        public string SenderName { get; set; }
        public string SenderEmailAddress { get; set; }
        public string SenderSmtpAddress { get; set; }
        public string SentRepresentingName { get; set; }
        public string DisplayTo { get; set; }
        public string DisplayCc { get; set; }
        public string DisplayBcc { get; set; }
        public string ReplyTo { get; set; }
        public DateTime ClientSubmitTime { get; set; }
        public string MessageClass { get; set; }
        public string ConversationTopic { get; set; }
        public string InternetMessageId { get; set; }
        public MapiPropertyCollection Properties { get; } = new MapiPropertyCollection();
        public List<MapiAttachment> Attachments { get; } = new List<MapiAttachment>();
        public List<MapiRecipient> Recipients { get; } = new List<MapiRecipient>();

        public void Dispose()
        {
        }

        private static NotSupportedException NotAvailable() =>
            new NotSupportedException("Aspose.Email is a stand-in here: it reads no message.");
    }

    public class MapiPropertyCollection : Dictionary<long, MapiProperty>
    {
        public new MapiProperty this[long tag] => TryGetValue(tag, out var p) ? p : null;
    }

    public class MapiProperty
    {
        public object Value { get; set; }
        public string GetString() => Convert.ToString(Value);
        public int GetInt32() => Convert.ToInt32(Value);
        public DateTime GetDateTime() => Convert.ToDateTime(Value);
        public override string ToString() => GetString();
    }

    public class MapiAttachment
    {
        public string FileName { get; set; }
        public string LongFileName { get; set; }
        public bool IsInline { get; set; }
        public MapiPropertyCollection Properties { get; } = new MapiPropertyCollection();
    }

    public class MapiRecipient
    {
        public string EmailAddress { get; set; }
        public MapiRecipientType RecipientType { get; set; }
    }

    public enum MapiRecipientType
    {
        MAPI_ORIG = 0,
        MAPI_TO = 1,
        MAPI_CC = 2,
        MAPI_BCC = 3
    }

    public static class MapiPropertyTag
    {
        public const long PR_IMPORTANCE = 0x170003;
        public const long PR_PRIORITY = 0x260003;
        public const long PR_SENSITIVITY = 0x360003;
        public const long PR_MESSAGE_SIZE = 0xE080003;
        public const long PR_CREATION_TIME = 0x30070040;
        public const long PR_MESSAGE_DELIVERY_TIME = 0xE060040;
        public const long PR_SENT_REPRESENTING_NAME = 0x42001F;
        public const long PR_LAST_MODIFICATION_TIME = 0x30080040;
    }
}
