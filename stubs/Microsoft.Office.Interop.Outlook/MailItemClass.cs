// Stand-in for the Outlook mail item and its collections (Outlook interop, not served here): a mail item held in
// memory with recipients, attachments, user properties and MAPI properties; SaveAs writes a .msg file with MsgKit.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    public class MailItemClass : MailItem
    {
        private readonly ApplicationClass _app;
        private bool _deleted;

        public MailItemClass(ApplicationClass app)
        {
            _app = app;
            RecipientsObject = new RecipientsClass();
            AttachmentsObject = new AttachmentsClass();
        }

        internal FolderClass ParentFolder;
        public Application Application => _app;
        public NameSpace Session => _app.Session;
        public object Parent => ParentFolder;
        public OlObjectClass Class => OlObjectClass.olMail;
        public string EntryID { get; } = StoreClass.NewId();
        public string MessageClass { get; set; } = "IPM.Note";
        public string Subject { get; set; } = string.Empty;
        public string Body { get; set; } = string.Empty;
        public string HTMLBody { get; set; } = string.Empty;
        public OlBodyFormat BodyFormat { get; set; } = OlBodyFormat.olFormatHTML;
        public string To { get => Join(OlMailRecipientType.olTo); set => SetRecipients(value, OlMailRecipientType.olTo); }
        public string CC { get => Join(OlMailRecipientType.olCC); set => SetRecipients(value, OlMailRecipientType.olCC); }
        public string BCC { get => Join(OlMailRecipientType.olBCC); set => SetRecipients(value, OlMailRecipientType.olBCC); }
        public string SenderName { get; set; } = string.Empty;
        public string SenderEmailAddress { get; set; } = string.Empty;
        public string SenderEmailType { get; set; } = "SMTP";
        public string SentOnBehalfOfName { get; set; } = string.Empty;
        public AddressEntry Sender { get; set; }
        public DateTime ReceivedTime { get; set; } = DateTime.Now;
        public DateTime SentOn { get; set; } = new DateTime(4501, 1, 1);
        public DateTime CreationTime { get; set; } = DateTime.Now;
        public DateTime LastModificationTime { get; set; } = DateTime.Now;
        public bool Sent { get; set; }
        public bool Saved { get; private set; }
        public int Size => Subject.Length + Body.Length + HTMLBody.Length + AttachmentsObject.List.Sum(a => a.Size);
        public string Categories { get; set; } = string.Empty;
        public string ConversationTopic { get; set; }
        public string ConversationID { get; set; } = StoreClass.NewId();
        public OlImportance Importance { get; set; } = OlImportance.olImportanceNormal;
        public OlSensitivity Sensitivity { get; set; } = OlSensitivity.olNormal;
        public RecipientsClass RecipientsObject { get; }
        public Recipients Recipients => RecipientsObject;
        public Recipients ReplyRecipients { get; } = new RecipientsClass();
        public AttachmentsClass AttachmentsObject { get; }
        public Attachments Attachments => AttachmentsObject;
        public UserProperties UserProperties { get; } = new UserPropertiesClass();
        public PropertyAccessor PropertyAccessor { get; } = new PropertyAccessorClass();
        public Inspector GetInspector => new InspectorClass(this);

        /// <summary>Saving puts a new item into Drafts, as Outlook does.</summary>
        public void Save()
        {
            ThrowIfDeleted();
            Saved = true;
            LastModificationTime = DateTime.Now;
            if (ParentFolder == null)
                ((FolderClass)Session.GetDefaultFolder(OlDefaultFolders.olFolderDrafts)).ItemsObject.Insert(this);
            else
                ParentFolder.ItemsObject.Changed(this);
        }

        public void SaveAs(string Path, object Type = null)
        {
            ThrowIfDeleted();
            var type = Type == null || Type == Missing.Value ? OlSaveAsType.olMSG : (OlSaveAsType)Convert.ToInt32(Type);
            if (type == OlSaveAsType.olTXT)
            {
                File.WriteAllText(Path, Subject + Environment.NewLine + Body);
                return;
            }
            if (type != OlSaveAsType.olMSG && type != OlSaveAsType.olMSGUnicode)
                throw new COMException("The stand-in saves mail items as .msg or .txt only.", unchecked((int)0x80004001));

            using (var email = new MsgKit.Email(new MsgKit.Sender(SenderEmailAddress, SenderName), Subject, !Sent))
            {
                foreach (RecipientClass r in RecipientsObject)
                {
                    if (r.Type == (int)OlMailRecipientType.olCC) email.Recipients.AddCc(r.Address, r.Name);
                    else if (r.Type == (int)OlMailRecipientType.olBCC) email.Recipients.AddBcc(r.Address, r.Name);
                    else email.Recipients.AddTo(r.Address, r.Name);
                }
                email.BodyText = Body;
                if (!string.IsNullOrEmpty(HTMLBody)) email.BodyHtml = HTMLBody;
                if (Sent) email.SentOn = SentOn;
                email.ReceivedOn = ReceivedTime;
                email.Importance = (MsgKit.Enums.MessageImportance)(int)Importance;
                foreach (var a in AttachmentsObject.List)
                    email.Attachments.Add(new MemoryStream(a.Content), a.FileName);
                email.Save(Path);
            }
        }

        public void Send()
        {
            ThrowIfDeleted();
            if (RecipientsObject.Count == 0)
                throw new COMException("Outlook does not recognize one or more names.", unchecked((int)0x80004005));
            _app.SendItem(this);
        }

        public void Delete()
        {
            ParentFolder?.ItemsObject.Removed(this);
            ParentFolder = null;
            _deleted = true;
        }

        public void Display(object Modal = null) => _app.ActiveInspectorObject = new InspectorClass(this);
        public void Close(OlInspectorClose SaveMode)
        {
            if (SaveMode == OlInspectorClose.olSave) Save();
        }

        public object Move(MAPIFolder DestFldr)
        {
            ThrowIfDeleted();
            ((FolderClass)DestFldr).ItemsObject.Insert(this);
            return this;
        }

        public object Copy()
        {
            var copy = (MailItemClass)MemberwiseClone();
            typeof(MailItemClass).GetProperty(nameof(EntryID)).SetValue(copy, StoreClass.NewId());
            return copy;
        }

        private void ThrowIfDeleted()
        {
            if (_deleted) throw new COMException("The item has been moved or deleted.", unchecked((int)0x8004010A));
        }

        private string Join(OlMailRecipientType type) =>
            string.Join("; ", RecipientsObject.List.Where(r => r.Type == (int)type).Select(r => r.Name));

        private void SetRecipients(string value, OlMailRecipientType type)
        {
            RecipientsObject.List.RemoveAll(r => r.Type == (int)type);
            foreach (var name in (value ?? "").Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                RecipientsObject.List.Add(new RecipientClass(name.Trim(), name.Trim()) { Type = (int)type });
        }
    }

    public class RecipientClass : Recipient
    {
        public RecipientClass(string name, string address)
        {
            Name = name;
            Address = address;
            AddressEntry = new AddressEntryClass(name, address);
        }

        public string Name { get; }
        public string Address { get; }
        public AddressEntry AddressEntry { get; }
        public int Type { get; set; } = (int)OlMailRecipientType.olTo;
        public PropertyAccessor PropertyAccessor { get; } = new PropertyAccessorClass();
        public bool Resolve() => Address.Contains("@");
    }

    /// <summary>An SMTP address entry (the stand-in holds no Exchange directory).</summary>
    public class AddressEntryClass : AddressEntry
    {
        public AddressEntryClass(string name, string address)
        {
            Name = name;
            Address = address;
        }

        public string Name { get; }
        public string Address { get; }
        public string Type => "SMTP";
        public OlAddressEntryUserType AddressEntryUserType => OlAddressEntryUserType.olSmtpAddressEntry;
        public PropertyAccessor PropertyAccessor { get; } = new PropertyAccessorClass();
        public ExchangeUser GetExchangeUser() => null;
    }

    public class RecipientsClass : ListCollection<RecipientClass>, Recipients
    {
        public RecipientsClass() : base(new List<RecipientClass>()) { }
        Recipient _Recipients.this[object Index] => (Recipient)Item(Index);
        Recipient _Recipients.Item(object Index) => (Recipient)Item(Index);

        public Recipient Add(string Name)
        {
            var r = new RecipientClass(Name, Name);
            List.Add(r);
            return r;
        }

        public bool ResolveAll() => List.All(r => r.Resolve());
    }

    public class AttachmentClass : Attachment
    {
        private readonly AttachmentsClass _owner;

        public AttachmentClass(AttachmentsClass owner, string fileName, byte[] content, OlAttachmentType type)
        {
            _owner = owner;
            FileName = fileName;
            DisplayName = fileName;
            Content = content;
            Type = type;
        }

        public byte[] Content { get; }
        public string FileName { get; }
        public string DisplayName { get; set; }
        public string PathName => null;
        public int Index => _owner.List.IndexOf(this) + 1;
        public int Size => Content.Length;
        public OlAttachmentType Type { get; }
        public PropertyAccessor PropertyAccessor { get; } = new PropertyAccessorClass();
        public void SaveAsFile(string Path) => File.WriteAllBytes(Path, Content);
        public void Delete() => _owner.List.Remove(this);
    }

    public class AttachmentsClass : ListCollection<AttachmentClass>, Attachments
    {
        public AttachmentsClass() : base(new List<AttachmentClass>()) { }
        Attachment Attachments.this[object Index] => (Attachment)Item(Index);
        Attachment Attachments.Item(object Index) => (Attachment)Item(Index);

        /// <summary>Source is a file path (its bytes are copied in) or a mail item (kept as an embedded item).</summary>
        public Attachment Add(object Source, object Type = null, object Position = null, object DisplayName = null)
        {
            AttachmentClass a;
            if (Source is MailItemClass mail)
                a = new AttachmentClass(this, mail.Subject + ".msg", new byte[0], OlAttachmentType.olEmbeddeditem);
            else
                a = new AttachmentClass(this, Path.GetFileName((string)Source), File.ReadAllBytes((string)Source),
                    Type == null || Type == Missing.Value ? OlAttachmentType.olByValue : (OlAttachmentType)Convert.ToInt32(Type));
            if (DisplayName is string name && name.Length > 0) a.DisplayName = name;
            List.Add(a);
            return a;
        }

        public void Remove(int Index) => List.RemoveAt(Index - 1);
    }

    public class UserPropertyClass : UserProperty
    {
        private readonly UserPropertiesClass _owner;

        public UserPropertyClass(UserPropertiesClass owner, string name, OlUserPropertyType type)
        {
            _owner = owner;
            Name = name;
            Type = type;
        }

        public string Name { get; }
        public object Value { get; set; }
        public OlUserPropertyType Type { get; }
        public void Delete() => _owner.List.Remove(this);
    }

    public class UserPropertiesClass : ListCollection<UserPropertyClass>, UserProperties
    {
        public UserPropertiesClass() : base(new List<UserPropertyClass>()) { }
        UserProperty UserProperties.this[object Index] => (UserProperty)Item(Index);
        UserProperty UserProperties.Item(object Index) => (UserProperty)Item(Index);
        protected override object ByName(string name) => Find(name);

        public UserProperty Add(string Name, OlUserPropertyType Type, object AddToFolderFields = null, object DisplayFormat = null)
        {
            var p = (UserPropertyClass)Find(Name);
            if (p == null) List.Add(p = new UserPropertyClass(this, Name, Type));
            return p;
        }

        public UserProperty Find(string Name, object Custom = null) =>
            List.FirstOrDefault(p => string.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase));

        public void Remove(int Index) => List.RemoveAt(Index - 1);
    }

    public class CategoryClass : Category
    {
        public string Name { get; set; }
        public OlCategoryColor Color { get; set; }
        public string CategoryID { get; } = "{" + Guid.NewGuid().ToString().ToUpperInvariant() + "}";
    }

    public class CategoriesClass : ListCollection<CategoryClass>, Categories
    {
        public CategoriesClass() : base(new List<CategoryClass>()) { }
        Category Categories.this[object Index] => (Category)Item(Index);
        Category Categories.Item(object Index) => (Category)Item(Index);
        protected override object ByName(string name) => List.FirstOrDefault(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase));

        public Category Add(string Name, object Color = null, object ShortcutKey = null)
        {
            if (List.Any(c => string.Equals(c.Name, Name, StringComparison.OrdinalIgnoreCase)))
                throw new COMException("A category with this name already exists.", unchecked((int)0x80070057));
            var c = new CategoryClass { Name = Name, Color = Color == null || Color == Missing.Value ? OlCategoryColor.olCategoryColorNone : (OlCategoryColor)Convert.ToInt32(Color) };
            List.Add(c);
            return c;
        }

        public void Remove(object Index) => List.Remove((CategoryClass)((Categories)this).Item(Index));
    }

    /// <summary>MAPI properties by schema name; a property never set is not found, as in Outlook.</summary>
    public class PropertyAccessorClass : PropertyAccessor
    {
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public object GetProperty(string SchemaName) => _values.TryGetValue(SchemaName, out var v)
            ? v
            : throw new COMException($"The property \"{SchemaName}\" is unknown or cannot be found.", unchecked((int)0x8004010F));

        public void SetProperty(string SchemaName, object Value) => _values[SchemaName] = Value;
        public void DeleteProperty(string SchemaName) => _values.Remove(SchemaName);
        public string BinaryToString(object Value) => Value is byte[] bytes ? BitConverter.ToString(bytes).Replace("-", "") : Convert.ToString(Value);
    }
}
