// Stand-in for Aspose.Email.MailMessage (Aspose.Email is not to be used): loading and saving a message throw
// NotSupportedException, as no message is read or converted; the members are those the callers read.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Mime;

namespace Aspose.Email
{
    public class MailMessage : IDisposable
    {
        public static MailMessage Load(string fileName) => throw NotAvailable();

        public static MailMessage Load(string fileName, LoadOptions options) => throw NotAvailable();

        public static MailMessage Load(Stream stream, LoadOptions options) => throw NotAvailable();

        public string Subject { get; set; }
        public DateTime Date { get; set; }
        public TimeSpan TimeZoneOffset { get; set; }
        public MailAddress From { get; set; }
        public MailAddressCollection To { get; } = new MailAddressCollection();
        public MailAddressCollection CC { get; } = new MailAddressCollection();
        public AttachmentCollection Attachments { get; } = new AttachmentCollection();
        public string MessageId { get; set; }
        public MailSensitivity Sensitivity { get; set; }

        public void Save(Stream stream, SaveOptions options) => throw NotAvailable();

        public void Save(string fileName, SaveOptions options) => throw NotAvailable();

        public void Dispose()
        {
        }

        private static NotSupportedException NotAvailable() =>
            new NotSupportedException("Aspose.Email is a stand-in here: it reads and converts no message.");
    }

    public class MailAddress
    {
        public MailAddress(string address, string displayName)
        {
            Address = address;
            DisplayName = displayName;
        }

        public string Address { get; }
        public string DisplayName { get; }
    }

    public class MailAddressCollection : List<MailAddress>
    {
    }

    public abstract class AttachmentBase
    {
        public ContentType ContentType { get; set; } = new ContentType();
    }

    public class Attachment : AttachmentBase
    {
        public string Name { get; set; }
        public Stream ContentStream { get; set; } = Stream.Null;
    }

    public enum MailSensitivity
    {
        None = 0,
        Normal = 1,
        Personal = 2,
        Private = 3,
        CompanyConfidential = 4
    }

    public class AttachmentCollection : List<Attachment>
    {
    }

    public class LoadOptions
    {
    }

    public class MsgLoadOptions : LoadOptions
    {
    }

    public class EmlLoadOptions : LoadOptions
    {
    }

    [Flags]
    public enum MhtFormatOptions
    {
        None = 0,
        WriteHeader = 1,
    }

    public class SaveOptions
    {
        public static SaveOptions DefaultMsg => new SaveOptions();
        public static MhtSaveOptions DefaultMhtml => new MhtSaveOptions();
    }

    public class MhtSaveOptions : SaveOptions
    {
        public MhtFormatOptions MhtFormatOptions { get; set; }
    }
}
