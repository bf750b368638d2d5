/*
 * Wraps a late-bound Outlook item object so callers can read and write common item fields without
 * knowing whether it is a mail, task, appointment or other supported item. The constructor matches
 * the object against the supported Outlook interfaces. It remembers the matched interface type and
 * the store ID of the parent folder, and rejects anything else. Most properties, and the Save,
 * Send, Delete and SaveAs calls, go through reflection helpers that look up a member by name on
 * that remembered interface and apply it to the wrapped object. Dispose releases the COM reference
 * and clears the shared state, after which getProperty returns null.
 */
namespace RallaVik.DMF.OutlookShared
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Runtime.InteropServices;
    using DMFUtilities;
    using Microsoft.Office.Interop.Outlook;

    /// <summary>
    /// Disposing releases the wrapped COM object, so the wrapper owns that reference from
    /// construction until Dispose.
    /// </summary>
    public class OutlookItem : IDisposable
    {
        /// <summary>
        /// Interface type matched in the constructor, such as typeof(_TaskItem). getProperty,
        /// setProperty and invokeMethod all reflect against it rather than against the runtime COM
        /// type. It stays null with the parameterless constructor and after Dispose.
        /// </summary>
        protected Type itemType;
        /// <summary>
        /// Store ID of the parent folder, fixed at construction. It is null when the item's Parent
        /// is not a MAPIFolder or the wrapper came from the parameterless constructor.
        /// </summary>
        private readonly string _storeID;
        /// <summary>
        /// Assigning a new object here does not recompute itemType or the store ID, so reflection
        /// keeps using the interface matched for the original object.
        /// </summary>
        public object item { get; set; }
        /// <summary>
        /// Leaves item and itemType null. Reads through getProperty then come back null, because
        /// the lookup on the null type throws and is caught.
        /// </summary>
        public OutlookItem() { }

        /// <summary>
        /// Delegates to the single-argument constructor first, so the switch still validates the
        /// type and sets itemType. The store ID the switch derived from the parent folder is then
        /// replaced by the one passed in, even if that is null.
        /// </summary>
        public OutlookItem(object outlookItem, string storeID) : this(outlookItem)
        {
            _storeID = storeID;
        }

        public OutlookItem(object outlookItem)
        {
            item = outlookItem;

            // Cases are tried top to bottom and the first interface the object implements wins.
            // Each case reads the item's Parent and keeps its StoreID only when the parent is a
            // MAPIFolder, otherwise null. A null outlookItem matches no type pattern and falls to
            // default.
            switch (item)
            {
                case _MailItem _:
                    itemType = typeof(_MailItem);
                    _storeID = (((_MailItem)(MailItem)outlookItem).Parent as MAPIFolder)?.StoreID;
                    break;
                case _NoteItem _:
                    itemType = typeof(_NoteItem);
                    _storeID = (((_NoteItem)(NoteItem)outlookItem).Parent as MAPIFolder)?.StoreID;
                    break;
                case _PostItem _:
                    itemType = typeof(_PostItem);
                    _storeID = (((_PostItem)(PostItem)outlookItem).Parent as MAPIFolder)?.StoreID;
                    break;
                case _MeetingItem _:
                    itemType = typeof(_MeetingItem);
                    _storeID = (((_MeetingItem)(MeetingItem)outlookItem).Parent as MAPIFolder)?.StoreID;
                    break;
                case _ContactItem _:
                    itemType = typeof(_ContactItem);
                    _storeID = ((_ContactItem)outlookItem).Parent as MAPIFolder != null
                        ? ((MAPIFolder)((_ContactItem)outlookItem).Parent).StoreID
                        : null;
                    break;
                case _TaskItem _:
                    itemType = typeof(_TaskItem);
                    _storeID = ((_TaskItem)outlookItem).Parent as MAPIFolder != null
                        ? ((MAPIFolder)((_TaskItem)outlookItem).Parent).StoreID
                        : null;
                    break;
                case _TaskRequestItem _:
                    itemType = typeof(_TaskRequestItem);
                    _storeID = ((_TaskRequestItem)outlookItem).Parent as MAPIFolder != null
                        ? ((MAPIFolder)((_TaskRequestItem)outlookItem).Parent).StoreID
                        : null;
                    break;
                case _TaskRequestAcceptItem _:
                    itemType = typeof(_TaskRequestAcceptItem);
                    _storeID = ((_TaskRequestAcceptItem)outlookItem).Parent as MAPIFolder != null
                        ? ((MAPIFolder)((_TaskRequestAcceptItem)outlookItem).Parent).StoreID
                        : null;
                    break;
                case _TaskRequestDeclineItem _:
                    itemType = typeof(_TaskRequestDeclineItem);
                    _storeID = ((_TaskRequestDeclineItem)outlookItem).Parent as MAPIFolder != null
                        ? ((MAPIFolder)((_TaskRequestDeclineItem)outlookItem).Parent).StoreID
                        : null;
                    break;
                case _TaskRequestUpdateItem _:
                    itemType = typeof(_TaskRequestUpdateItem);
                    _storeID = ((_TaskRequestUpdateItem)outlookItem).Parent as MAPIFolder != null
                        ? ((MAPIFolder)((_TaskRequestUpdateItem)outlookItem).Parent).StoreID
                        : null;
                    break;
                case _AppointmentItem _:
                    itemType = typeof(_AppointmentItem);
                    _storeID = ((_AppointmentItem)outlookItem).Parent as MAPIFolder != null
                        ? ((MAPIFolder)((_AppointmentItem)outlookItem).Parent).StoreID
                        : null;
                    break;
                case _ReportItem _:
                    itemType = typeof(_ReportItem);
                    _storeID = ((_ReportItem)outlookItem).Parent as MAPIFolder != null
                        ? ((MAPIFolder)((_ReportItem)outlookItem).Parent).StoreID
                        : null;
                    break;
                // Unsupported objects, including null, are logged and rejected here, so any
                // wrapper built from an object has a non-null itemType.
                default:
                    Trace.WriteWarning("Attempt to save an unknown or unsupported type.");
                    throw new ArgumentOutOfRangeException("outlookItem");
            }
        }

        /// <summary>
        /// Exposes the wrapped object for dynamic, late-bound calls that bypass the reflection
        /// helpers and their error handling.
        /// </summary>
        public dynamic Item => item;

        /// <summary>
        /// Runs through invokeMethod, so if Outlook reports the object as deleted, the user sees an
        /// error box and Save returns normally instead of throwing.
        /// </summary>
        public void Save()
        {
            invokeMethod("Save");
        }
        public void Delete()
        {
            try
            {
                invokeMethod("Delete");
            }
            catch (Exception err)
            {
                // Exception.ToString includes inner exceptions, so the text still matches when
                // reflection wraps the COM error in a TargetInvocationException. A delete of an
                // already removed item is logged and ignored; every other failure is rethrown.
                if (err.ToString().Contains("The item has been moved or deleted"))
                {
                    Trace.WriteWarning("Delete MailItem attempted twice.");
                    return;
                }
                throw;
            }
        }

        /// <summary>
        /// Same deleted-object handling as Save, since it also goes through invokeMethod.
        /// </summary>
        public void Send()
        {
            invokeMethod("Send");
        }
        #region overrides to support leveraging functions meant for OutlookItem in __MailItem

        /// <summary>
        /// Read by name through getProperty, so a missing property or a failed read yields null
        /// here rather than an exception.
        /// </summary>
        public string EntryID => (string)getProperty("EntryID");

        /// <summary>
        /// Returns the value captured at construction, not a fresh read from the item.
        /// </summary>
        public string StoreID => _storeID;

        /// <summary>
        /// Unboxes directly, so a null from getProperty throws here. The same holds for the other
        /// value-type getters except Sent and SentOn.
        /// </summary>
        public OlObjectClass Class => (OlObjectClass)getProperty("Class");
        /// <summary>
        /// Setters use setProperty, which catches nothing, so a failed write surfaces to the caller
        /// while a failed read only returns null.
        /// </summary>
        public string HTMLBody { get => (string)getProperty("HTMLBody"); set => setProperty("HTMLBody", value); }
        public string Body { get => (string)getProperty("Body"); set => setProperty("Body", value); }

        /// <summary>
        /// To list of recipients resolved to smtp
        /// </summary>
        public string ToSMTPAddresses
        {
            get
            {
                var recipientList = new List<string>();
                try
                {
                    // Only recipients whose Type equals olTo are kept, and for each one the SMTP
                    // form is read through the recipient's PropertyAccessor. Example: To
                    // recipients A and B plus a CC recipient C give "A;B", and no To recipients
                    // give an empty string.
                    foreach (_Recipient recipient in (_Recipients)getProperty("Recipients"))
                    {
                        if (recipient.Type == (int)OlMailRecipientType.olTo)
                        {
                            var propAccessor = recipient.PropertyAccessor;
                            var smtpValue = propAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x39FE001E");
                            recipientList.Add(smtpValue.ToString());
                        }
                    }
                    return string.Join(";", recipientList.ToArray());
                }
                catch (Exception ex)
                {
                    // If Recipients cannot be read, getProperty returns null and the foreach
                    // throws. That and any failed per-recipient property read are logged and
                    // rethrown.
                    Trace.WriteError($"Resolving To addresses to SMTP failed. {ex}");
                    throw;
                }
            }
        }

        /// <summary>
        /// To list of recipients
        /// </summary>
        public string ToAddresses
        {
            get
            {
                var recipientList = new List<string>();
                try
                {
                    // Same olTo filter as ToSMTPAddresses, but takes each recipient's Address as
                    // Outlook reports it instead of reading the SMTP property.
                    foreach (_Recipient recipient in (_Recipients)getProperty("Recipients"))
                    {
                        if (recipient.Type == (int)OlMailRecipientType.olTo)
                        {
                            recipientList.Add(recipient.Address);
                        }
                    }
                    return string.Join(";", recipientList.ToArray());
                }
                catch (Exception ex)
                {
                    Trace.WriteError($"Resolving To addresses failed. {ex}");
                    throw;
                }
            }
        }

        public string FromSMTPAddresses
        {
            get
            {
                try
                {
                    // The as cast yields null when Sender is missing or not an address entry. The
                    // resulting NullReferenceException lands in the catch like any
                    // PropertyAccessor failure.
                    var addressEntry = getProperty("Sender") as _AddressEntry;
                    return (string)addressEntry.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x39FE001E");
                }
                catch (Exception ex)
                {
                    // Instead of rethrowing, this getter falls back to SenderEmailAddress, which
                    // it reads once for the log and once for the return value.
                    Trace.WriteError($"Resolving From addresses to SMTP failed. Attempting to use sender email address. {ex}");
                    Trace.WriteError((string)getProperty("SenderEmailAddress"));
                    return (string)getProperty("SenderEmailAddress");
                }
            }
        }

        public string FromAddresses
        {
            get
            {
                try
                {
                    // getProperty already swallows errors and returns null, so this catch only
                    // sees failures of the string cast.
                    return (string)getProperty("SenderEmailAddress");
                }
                catch (Exception ex)
                {
                    Trace.WriteError($"Resolving From addresses failed. {ex}");
                    throw;
                }
            }
        }

        #region CC
        /// <summary>
        /// CC list of recipients resolved to smtp
        /// </summary>
        public string CCSMTPAddresses
        {
            get
            {
                var recipientList = new List<string>();
                try
                {
                    // Same pattern as ToSMTPAddresses with olCC as the filter. Results are joined
                    // with semicolons, and an empty list gives an empty string.
                    foreach (_Recipient recipient in (_Recipients)getProperty("Recipients"))
                    {
                        if (recipient.Type == (int)OlMailRecipientType.olCC)
                        {
                            var propAccessor = recipient.PropertyAccessor;
                            var smtpValue = propAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x39FE001E");
                            recipientList.Add(smtpValue.ToString());
                        }
                    }
                    return string.Join(";", recipientList.ToArray());
                }
                catch (Exception ex)
                {
                    Trace.WriteError($"Resolving CC addresses to SMTP failed. {ex}");
                    throw;
                }
            }
        }

        /// <summary>
        /// CC list of recipients
        /// </summary>
        public string CCAddresses
        {
            get
            {
                var recipientList = new List<string>();
                try
                {
                    // CC counterpart of ToAddresses: the Address of each olCC recipient, not
                    // resolved to SMTP.
                    foreach (_Recipient recipient in (_Recipients)getProperty("Recipients"))
                    {
                        if (recipient.Type == (int)OlMailRecipientType.olCC)
                        {
                            recipientList.Add(recipient.Address);
                        }
                    }
                    return string.Join(";", recipientList.ToArray());
                }
                catch (Exception ex)
                {
                    Trace.WriteError($"Resolving CC addresses failed. {ex}");
                    throw;
                }
            }
        }
        #endregion CC

        #region BCC
        /// <summary>
        /// BCC list of recipients resolved to smtp
        /// </summary>
        public string BCCSMTPAddresses
        {
            get
            {
                var recipientList = new List<string>();
                try
                {
                    // BCC counterpart of the SMTP lookups above, filtered on olBCC, with the same
                    // log-and-rethrow handling.
                    foreach (_Recipient recipient in (_Recipients)getProperty("Recipients"))
                    {
                        if (recipient.Type == (int)OlMailRecipientType.olBCC)
                        {
                            var propAccessor = recipient.PropertyAccessor;
                            var smtpValue = propAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x39FE001E");
                            recipientList.Add(smtpValue.ToString());
                        }
                    }
                    return string.Join(";", recipientList.ToArray());
                }
                catch (Exception ex)
                {
                    Trace.WriteError($"Resolving BCC addresses to SMTP failed. {ex}");
                    throw;
                }
            }
        }

        /// <summary>
        /// BCC list of recipients
        /// </summary>
        public string BCCAddresses
        {
            get
            {
                var recipientList = new List<string>();
                try
                {
                    // Unresolved Address of each olBCC recipient, joined with semicolons.
                    foreach (_Recipient recipient in (_Recipients)getProperty("Recipients"))
                    {
                        if (recipient.Type == (int)OlMailRecipientType.olBCC)
                        {
                            recipientList.Add(recipient.Address);
                        }
                    }
                    return string.Join(";", recipientList.ToArray());
                }
                catch (Exception ex)
                {
                    Trace.WriteError($"Resolving BCC addresses failed. {ex}");
                    throw;
                }
            }
        }

        #endregion BCC

        public ItemProperties ItemProperties
        {
            // Returns null rather than throwing when the matched interface has no ItemProperties
            // property or the read fails.
            get => (ItemProperties)getProperty("ItemProperties");
        }

        #endregion overrides

        #region private helpers
        private void setProperty(string propertyName, object value)
        {
            // Looks up the property on itemType by name with no catch. An unknown name makes
            // GetProperty return null and the SetValue call throw, and COM errors from the setter
            // propagate.
            itemType.GetProperty(propertyName).SetValue(item, value, null);
        }

        /// <summary>
        /// Returns null in three cases: the name does not exist on itemType, the read throws
        /// (including when itemType is null after Dispose), or the property itself holds null.
        /// Callers therefore cannot tell a missing property from an empty one. It is virtual, so a
        /// subclass can supply values another way.
        /// </summary>
        protected virtual object getProperty(string propertyName)
        {
            try
            {
                var prop = itemType.GetProperty(propertyName);
                object value = null;
                if (prop != null)
                {
                    value = prop.GetValue(item, null);
                }

                return value;
            }
            catch
            {
                return null;
            }
        }

        private void invokeMethod(string methodName)
        {
            try
            {
                // Calls a parameterless method by name on itemType. If GetMethod finds nothing,
                // the null reference fails inside the try and is rethrown because its text does
                // not match.
                itemType.GetMethod(methodName)
                    .Invoke(item, null);
            }
            catch (Exception err)
            {
                // A deleted-object error is logged, an error box is shown, and the call returns as
                // though it succeeded. Save and Send get no exception in that case.
                if (err.ToString().Contains("object has been deleted"))
                {
                    Trace.WriteError($"Item delete while attempting operation. {err}");
                    DMFMessageBox.ShowError();
                    return;
                }
                throw;
            }
        }
        /// <summary>
        /// Two-argument variant used by SaveAs, with the same deleted-object handling and the
        /// arguments passed in order.
        /// </summary>
        private void invokeMethod(string methodName, object arg1, object arg2)
        {
            try
            {
                itemType.GetMethod(methodName).Invoke(item,
                    new[] { arg1, arg2 });
            }
            catch (Exception err)
            {
                if (err.ToString().Contains("object has been deleted"))
                {
                    Trace.WriteError($"Item delete while attempting operation. {err}");
                    DMFMessageBox.ShowError();
                    return;
                }
                throw;
            }
        }
        #endregion private helpers

        /// <summary>
        /// Set by Dispose. It is public and settable, and nothing in this class checks it before
        /// touching item.
        /// </summary>
        public bool Disposed { get; set; } = false;

        #region IDisposable
        public void Dispose()
        {
            // ReleaseComObject lowers the reference count of the runtime callable wrapper for the
            // wrapped item. The null check lets Dispose run more than once without error.
            if (item != null)
                Marshal.ReleaseComObject(item);

            // Clearing itemType makes later getProperty calls return null, and makes invokeMethod
            // and setProperty throw.
            itemType = null;
            item = null;
            Disposed = true;
        }
        #endregion IDisposable

        #region Not OL Overrides

        /// <summary>
        /// In this region a getter either forwards through getProperty or throws
        /// NotImplementedException. The only setters that write through are Categories and Subject,
        /// and SaveAs is the only method that reaches the item.
        /// </summary>
        public Actions Actions => throw new NotImplementedException();

        public bool AlternateRecipientAllowed { get => (bool)getProperty("AlternateRecipientAllowed"); set => throw new NotImplementedException(); }

        public Application Application => (Application)getProperty("Application");

        public Attachments Attachments => (Attachments) getProperty("Attachments");

        public bool AutoForwarded { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

        public bool AutoResolvedWinner => throw new NotImplementedException();

        public string From { get => (string)getProperty("From"); set => throw new NotImplementedException(); }

        public string BCC { get => (string)getProperty("BCC"); set => throw new NotImplementedException(); }

        public string BillingInformation { get => (string)getProperty("BillingInformation"); set => throw new NotImplementedException(); }

        public OlBodyFormat BodyFormat { get => (OlBodyFormat)getProperty("BodyFormat"); set => throw new NotImplementedException(); }

        public string CC { get => (string)getProperty("CC"); set => throw new NotImplementedException(); }

        /// <summary>
        /// One of the two setters in this region that writes through setProperty, and so it can
        /// throw on failure.
        /// </summary>
        public string Categories { get => (string)getProperty("Categories"); set => setProperty("Categories", value); }

        public void ClearConversationIndex()
        {
            throw new NotImplementedException();
        }

        public void Close(OlInspectorClose saveMode)
        {
            throw new NotImplementedException();
        }

        public string Companies { get => (string)getProperty("Companies"); set => throw new NotImplementedException(); }

        public Conflicts Conflicts => (Conflicts)getProperty("Conflicts");

        public string ConversationIndex => (string)getProperty("ConversationIndex");

        public string ConversationTopic => (string)getProperty("ConversationTopic");

        public string ConversationId => (string)getProperty("ConversationId");

        public object Copy()
        {
            throw new NotImplementedException();
        }

        public DateTime CreationTime => (DateTime)getProperty("CreationTime");

        public DateTime DeferredDeliveryTime { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }
        public bool DeleteAfterSubmit { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

        public void Display([Optional] object Modal)
        {
            throw new NotImplementedException();
        }

        public OlDownloadState DownloadState => throw new NotImplementedException();

        public bool EnableSharedAttachments { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

        public DateTime ExpiryTime { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

        public DateTime FlagDueBy { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

        public OlFlagIcon FlagIcon { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }


        public string FlagRequest { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

        public OlFlagStatus FlagStatus { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

        public FormDescription FormDescription => throw new NotImplementedException();


        public MailItem Forward()
        {
            throw new NotImplementedException();
        }

        public Inspector GetInspector => throw new NotImplementedException();

        public bool HasCoverSheet { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

        public OlImportance Importance { get => (OlImportance)getProperty("Importance"); set => throw new NotImplementedException(); }

        public int InternetCodepage { get => (int)getProperty("InternetCodepage"); set => throw new NotImplementedException(); }

        public bool IsConflict => (bool)getProperty("IsConflict");

        public bool IsIPFax { get => (bool)getProperty("IsIPFax"); set => throw new NotImplementedException(); }

        public DateTime LastModificationTime => (DateTime)getProperty("LastModificationTime");


        public Links Links => throw new NotImplementedException();

        public object MAPIOBJECT => throw new NotImplementedException();

        public OlRemoteStatus MarkForDownload { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

        public string MessageClass { get => (string)getProperty("MessageClass"); set => throw new NotImplementedException(); }

        public string Mileage { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

        public object Move(MAPIFolder destinationFolder)
        {

            throw new NotImplementedException();
        }

        public bool NoAging { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

        public bool OriginatorDeliveryReportRequested { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

        public int OutlookInternalVersion => (int)getProperty("OutlookInternalVersion");

        public string OutlookVersion => (string)getProperty("OutlookVersion");

        /// <summary>
        /// Parent is read fresh on each call, unlike StoreID, which was taken from Parent once at
        /// construction.
        /// </summary>
        public object Parent => getProperty("Parent");

        public OlPermission Permission { get => (OlPermission)getProperty("Permission"); set => throw new NotImplementedException(); }

        public OlPermissionService PermissionService { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

        public void PrintOut()
        {
            throw new NotImplementedException();
        }

        public bool ReadReceiptRequested { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

        public string ReceivedByEntryID => throw new NotImplementedException();

        public string ReceivedByName => throw new NotImplementedException();

        public string ReceivedOnBehalfOfEntryID => throw new NotImplementedException();

        public string ReceivedOnBehalfOfName => throw new NotImplementedException();

        public DateTime ReceivedTime => (DateTime)getProperty("ReceivedTime");

        public bool RecipientReassignmentProhibited { get => (bool)getProperty("RecipientReassignmentProhibited"); set => throw new NotImplementedException(); }

        public Recipients Recipients => (Recipients)getProperty("Recipients");

        public bool ReminderOverrideDefault { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

        public bool ReminderPlaySound { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

        public bool ReminderSet { get => (bool)getProperty("ReminderSet"); set => throw new NotImplementedException(); }

        public string ReminderSoundFile { get => (string)getProperty("ReminderSoundFile"); set => throw new NotImplementedException(); }

        public DateTime ReminderTime { get => (DateTime)getProperty("ReminderTime"); set => throw new NotImplementedException(); }

        public OlRemoteStatus RemoteStatus { get => (OlRemoteStatus)getProperty("RemoteStatus"); set => throw new NotImplementedException(); }

        public MailItem Reply()
        {
            throw new NotImplementedException();
        }

        public MailItem ReplyAll()
        {
            throw new NotImplementedException();
        }

        public string ReplyRecipientNames => (string)getProperty("ReplyRecipientNames");

        public Recipients ReplyRecipients => (Recipients)getProperty("ReplyRecipients");

        /// <summary>
        /// Forwards both arguments to the item's SaveAs through the two-argument invokeMethod. A
        /// deleted item therefore shows the error box and returns without an exception.
        /// </summary>
        public void SaveAs(string path, object type)
        {
            invokeMethod("SaveAs", path, type);
        }

        public MAPIFolder SaveSentMessageFolder { get => (MAPIFolder)getProperty("SaveSentMessageFolder"); set => throw new NotImplementedException(); }

        public bool Saved => (bool)getProperty("Saved");

        public string SenderEmailAddress => (string)getProperty("SenderEmailAddress");

        public string SenderEmailType => (string)getProperty("SenderEmailType");

        public string SenderName => (string)getProperty("SenderName");

        public OlSensitivity Sensitivity { get => (OlSensitivity)getProperty("Sensitivity"); set => throw new NotImplementedException(); }


        /// <summary>
        /// Falls back to false when getProperty returns null, for example when the property is
        /// absent on the matched interface or the read fails.
        /// </summary>
        public bool Sent => (bool)(getProperty("Sent") ?? false);

        /// <summary>
        /// Falls back to the current local time when SentOn cannot be read, so an unreadable value
        /// looks like a send time of now.
        /// </summary>
        public DateTime SentOn => (DateTime)(getProperty("SentOn") ?? DateTime.Now);

        public string SentOnBehalfOfName { get => (string)getProperty("SentOnBehalfOfName"); set => throw new NotImplementedException(); }

        public NameSpace Session => (NameSpace)getProperty("Session");

        public void ShowCategoriesDialog()
        {
            throw new NotImplementedException();
        }

        public int Size => (int)getProperty("Size");

        /// <summary>
        /// The other write-through setter in this region; a failed write throws, while a failed
        /// read returns null.
        /// </summary>
        public string Subject { get => (string)getProperty("Subject"); set => setProperty("Subject", value); }

        public bool Submitted => throw new NotImplementedException();

        public string To { get => (string)getProperty("To"); set => throw new NotImplementedException(); }

        public bool UnRead { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

        public UserProperties UserProperties => throw new NotImplementedException();

        public string VotingOptions { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

        public string VotingResponse { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

        public string TransportMessageHeaders
        {
            get
            {
                try
                {
                    // The as cast gives null when PropertyAccessor is missing, and the resulting
                    // exception is caught. Unlike the address getters, failures here are logged
                    // and turned into an empty string rather than rethrown.
                    return (PropertyAccessor as PropertyAccessor)
                        .GetProperty("http://schemas.microsoft.com/mapi/proptag/0x007D001E") as string;
                }
                catch (Exception ex)
                {
                    Trace.WriteError($"Failed to get {nameof(TransportMessageHeaders)}. {ex}");
                    return String.Empty;
                }
            }
        }

        /// <summary>
        /// Returned untyped; TransportMessageHeaders casts it to PropertyAccessor before reading a
        /// property from it.
        /// </summary>
        public object PropertyAccessor => getProperty("PropertyAccessor");

        #endregion Not OL Overrides
    }
}
