/*
 * Handles saving Outlook items to a chosen document-library location, both as the send-time step
 * of Save on Send and as an on-demand save of an existing item. On send,
 * OutlookApplication_ItemSendAsync rejects items that are already sent. For send-and-save items it
 * only records them in the local service's entry-id cache. In no-rules mode it saves the item,
 * checks its message class against the Save on Send configuration, and passes it to
 * ExecuteSendAndSaveAsync, whose boolean result is returned as the cancel flag. SaveAsync tags the
 * item, shows the save dialog, uploads through clsOutlookExplorer and then adds an addendum or
 * removes the tag. Instance fields carry the chosen location, file name and tag between these
 * steps, and a static bag of unsent ids is shared by every instance.
 */
using DMFOutlookCore;
using DMFUtilities;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.Extensibility.PEF;
using RallaVik.DMF.Outlook.Rules;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Outlook;
using RallaVik.DMF.WPFExtensions.SaveOnSendConfiguration;
using RallaVik.DMF.WPFExtensions.Windows;
using Microsoft.Office.Interop.Outlook;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Workflow.Activities.Rules;

namespace RallaVik.DMF.OutlookShared
{
    public sealed partial class SendAndSave : IDisposable
    {
        /// <summary>
        /// Static, so one bag is shared by every SendAndSave instance; ConcurrentBag keeps
        /// duplicates, so only AddTempIdsToUnsentEntryIds checks for an existing id before adding.
        /// </summary>
        private static readonly ConcurrentBag<string> s_unsentEntryIds = new ConcurrentBag<string>();

        /// <summary>
        /// Its string form is passed as the operation name on every "Add" or "Delete" call to the
        /// local service cache, except the outgoing-rule case, which uses ProcessOutgoingRule.
        /// </summary>
        private SaveOnSendOperation _saveOnSendOperation;
        private bool _complete;
        private string _entryId = "";
        private string _mvTag = string.Empty;
        private string _formattedFileName = string.Empty;
        private string _listName = string.Empty;
        private string _urlDisplayName = string.Empty;
        private string _webAppUrl = string.Empty;
        /// <summary>
        /// Passed by ref to GetFormattedFilename, so the value written by one file-name build
        /// carries into the next one on this instance.
        /// </summary>
        private string _sentOnNowValue = string.Empty;

        private Application _application;
        private readonly string _currentUser;
        private OutlookItem _outlookItem;
        private Server _mvTagServerObject;
        private RallaVik.DMF.Extensibility.PEF.IOutlookItems _outlookItems;
        /// <summary>
        /// Set to true in the no-rules send path; together with _sendAndSave it blocks the
        /// delete-after-upload step in CanDeleteEmailAfterUpload.
        /// </summary>
        private bool _saveOnSend;
        private bool _sendAndSave;
        private IOutlookExplorer _outlookMefExplorer;
        private NameSpace _nameSpace;
        private MAPIFolder _sentFolder;
        /// <summary>
        /// Set in the constructor and recomputed in ExecuteSendAndSaveAsync, because the send path
        /// replaces _outlookItem with a wrapper around the item being sent.
        /// </summary>
        private string _messageIdentifier;

        /// <summary>
        /// Holds the location chosen for the current save; SaveAsync fills it from the filing data
        /// and then overwrites it with the dialog's choice. When it is not blank, it also selects
        /// the server whose invalid-character patterns are applied.
        /// </summary>
        public string ListFullUrl { get; set; } = string.Empty;


        /// <summary>
        /// Reads the current user's name from the session once and keeps it for the property and
        /// upload calls. It wraps the passed message and derives its identifier before
        /// InitializeProperties stores the item collection and explorer.
        /// </summary>
        public SendAndSave(
            Application outlookApplication, 
            RallaVik.DMF.Extensibility.PEF.IOutlookItems outlookItems, 
            IOutlookExplorer outlookMefExplorer, 
            object message)
        {
            _application = outlookApplication;
            _currentUser = _application.Session.CurrentUser.Name;
            _outlookItem = new OutlookItem(message);
            _messageIdentifier = GetMessageIdentifier(_outlookItem);
            InitializeProperties(outlookItems, outlookMefExplorer);
        }

        /// <summary>
        /// Handles the item send event for new mail messages and also replies and forwards.
        /// </summary>
        /// <param name="item">Outlook item</param>
        public async Task<bool> OutlookApplication_ItemSendAsync(object item)
        {
            bool cancelled = false;

            // An item that is already sent returns true straight away, before any subject lookup,
            // cache call or dialog.
            if (HasItemBeenSent(item)) return true;

            // For an item type the switch does not know, both subject and entryId come back empty,
            // so the cache lookup in ExecuteSendAndSaveAsync is skipped.
            string subject = GetSubjectAndEntryId(item, out string entryId);
            Trace.WriteInformation($"Start of OutlookApplication_ItemSend - {subject}");

            try
            {
                // Send-and-save items take this branch only while no-rules mode is off; with
                // no-rules mode on, every item goes to the second branch. With both off, nothing
                // runs and false is returned.
                if (_sendAndSave && !DMFSettings.Current.SaveOnSendNoRules.Value)
                {
                    OutlookItem oItem = new OutlookItem(item);

                    // The entry id is recorded with "Add" and the current operation name, and the
                    // item is let through with false and no dialog.
                    LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                            proxy.UpdateEntryIdToCache(oItem.EntryID, oItem.Subject, DateTime.Now, "Add"
                            , _saveOnSendOperation.ToString()));
                    return false;
                }

                //if save on send no rules active
                else if (DMFSettings.Current.SaveOnSendNoRules.Value)
                {
                    // set to empty to ensure filing tag is not found in cached email properties
                    _mvTag = string.Empty;

                    _formattedFileName = string.Empty;
                    _listName = string.Empty;
                    ListFullUrl = string.Empty;
                    _urlDisplayName = string.Empty;
                    // Clearing every location field makes sure the dialog defaults and file name
                    // are rebuilt for this item and not inherited from an earlier send on the same
                    // instance.
                    _saveOnSend = true;

                    if (_outlookItem != null)
                    {
                        // Drops the old wrapper's reference to its item before the field is
                        // pointed at a new wrapper around the item being sent.
                        _outlookItem.item = null;
                    }

                    _outlookItem = new OutlookItem(item);
                    // The item is saved before EntryID is read, so entryId reflects the stored
                    // item rather than the value read from the raw item above.
                    _outlookItem.Save();
                    entryId = _outlookItem.EntryID;

                    // Check if Outlook message class is in the skip list (e.g., voicemail, fax emails)
                    // These emails should not trigger the save dialog for Save on Send
                    if (SkipSaveForOutlookItem(_outlookItem))
                    {
                        Trace.WriteInformation($"Outlook item with subject: '{_outlookItem.Subject}' (message class: '{_outlookItem.MessageClass}') does not trigger save dialog. Skipping save on send.");
                        return false;
                    }

                    // Only this call can set cancelled to true; every other path leaves it false.
                    cancelled = await ExecuteSendAndSaveAsync(entryId, subject);
                }
            }
            catch (System.Exception ex)
            {
                // Exceptions are logged and swallowed, so a failure returns the current cancelled
                // value (false unless ExecuteSendAndSaveAsync already returned) and does not block
                // the send.
                Trace.WriteError(ex.ToString());
            }

            return cancelled;
        }

        /// <summary>
        /// This method should be used for operations that will be executed from the RallaVik ribbon.
        /// This is necessary to avoid a deadlock in Outlook across ALL operations given we are
        /// synchronously invoking on the Main thread.
        /// An example is the PEF operation.
        /// </summary>
        internal async Task SaveAsync(bool existingItem)
        {
            // Only existing items are handled; for false the call completes at once with no
            // effect.
            if (!existingItem)
            {
                return;
            }

            try
            {
                string predictiveEmailFilingServer = string.Empty;

                // Runs before any await so that continuations and the WPF dialog have the
                // application's synchronization context.
                RallaVik.DMF.WPFExtensions.DMFApplication.Current.EnsureSynchronizationContext();

                _outlookItem.Save();

                // Sent is captured before the dialog and upload, and it later decides whether an
                // addendum is added and the item may be deleted.
                bool isSent = _outlookItem.Sent;

                DMFOutlookCore.clsOutlook clsOutlook = new DMFOutlookCore.clsOutlook();

                bool saveLocationChanged = false;
                IList<IOutlookData> outlookEntryDataCollection = null;

                // The server address may come back empty; the tag-removal step below then does
                // nothing.
                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                {
                    predictiveEmailFilingServer = proxy.GetPEFServerUrl();
                });

                // With a null EntryID no filing data is requested, the collection stays null, and
                // control falls through to the parameterless SaveAsync.
                if (_outlookItem.EntryID != null)
                {
                    // Need to read properties from the file / URL after it has been saved.
                    IEmailProperties emailProperties = DMFOutlookCore.Utils.GetEmailProperties(_outlookItem, _currentUser, null);
                    List<IEmailProperties> emailPropertiesList = new List<IEmailProperties>();
                    emailPropertiesList.Add(emailProperties);

                    // Process property tags for existing items.
                    _outlookItems.SetEmailProperties(
                        emailPropertiesList, 
                        _application.ActiveExplorer()?.CurrentFolder?.EntryID, 
                        _application.GetNamespace("MAPI"),
                        _application.ActiveExplorer()?.CurrentFolder?.StoreID,
                        predictiveEmailFilingServer,
                        DMFSettings.Current.PredictiveEmailFilingType.Value.ToString());

                    // The "To" condition is stored on the collection and also passed to the
                    // processing call, so both sides use the same field condition.
                    _outlookItems.OutgoingFieldCondition = PredictiveEmailFilingCondition.To.ToString();

                    // RetainExistingPEFLocation is passed as text, and false marks this as a
                    // manual save, not automatic filing.
                    outlookEntryDataCollection = await ProcessPEFPreOperationsAsync(_outlookItems, _outlookItems.OutgoingFieldCondition, 
                        predictiveEmailFilingServer, DMFSettings.Current.RetainExistingPEFLocation.Value.ToString(), false);
                }

                // Cleared before the filing result is read, so a stale value from a previous call
                // can neither prefill the dialog nor set saveLocationChanged.
                ListFullUrl = string.Empty;

                // Only the first entry of the collection feeds the location, library, display name
                // and tag, and the dialog receives that same entry.
                if (outlookEntryDataCollection != null && outlookEntryDataCollection.Count > 0)
                {
                    ListFullUrl = outlookEntryDataCollection.First().SavedLocation;
                    _listName = outlookEntryDataCollection.First().SavedLibraryName;
                    _urlDisplayName = outlookEntryDataCollection.First().UrlDisplayName;
                    _mvTag = outlookEntryDataCollection.First().ExistingTagId;
                    // The name is taken from the item without the "DRAFT_" stripping that
                    // SetFormattedEmailFileName applies.
                    string fileName = clsOutlook.GetFormattedFilename(_outlookItem, false, ref _sentOnNowValue, "");

                    // File name will not be null at this point
                    if (IsMissingEmailFileExtension(fileName))
                    {
                        // add extension if needed
                        string ext = DMFSettings.Current.SaveEmailsAsEml.Value ? ".eml" : ".msg";
                        // Example with .msg configured: "Budget." has no extension, so it becomes
                        // "Budget" + ".msg"; "Budget.docx" becomes "Budget.docx.msg"; "Budget.PDF"
                        // is left as is.
                        fileName = fileName.TrimEnd('.') + ext;
                    }

                    if (DMFSettings.Current.RemoveInvalidChars.Value)
                    {
                        fileName = DMFStringProcessing.RemoveInvalidCharacters(fileName,
                            string.IsNullOrWhiteSpace(ListFullUrl)
                                ? null
                                : ServerCollection.Current[new Uri(ListFullUrl).GetLeftPart(UriPartial.Authority)]);
                    }

                    // The dialog is modal, so the lines below only run after the user closes it.
                    SaveDialog saveDialog = ShowSaveDialog(fileName, outlookEntryDataCollection.FirstOrDefault());

                    if (!string.IsNullOrEmpty(saveDialog.ListFullURL))
                    {
                        // Example: a filing location of .../lib1 and a dialog choice of .../lib2
                        // mark the location as changed for the upload; keeping .../lib1 leaves the
                        // flag false.
                        if (ListFullUrl != saveDialog.ListFullURL)
                        {
                            saveLocationChanged = true;
                        }

                        _listName = saveDialog.ListName;
                        ListFullUrl = saveDialog.ListFullURL;
                        _urlDisplayName = saveDialog.UrlDisplayName;
                        fileName = saveDialog.FileName;
                        // The web application address is the dialog server's path with leading and
                        // trailing slashes removed.
                        _webAppUrl = saveDialog.Server.path.OriginalString.Trim('/');

                        saveDialog.Close();

                        clsOutlookExplorer clsOutlookExplorer = new clsOutlookExplorer();
                        System.Collections.Generic.Dictionary<string, string> tagDictionary =
                            new System.Collections.Generic.Dictionary<string, string>();

                        // The upload receives the dialog's file name and server together with the
                        // tag found by the filing step.
                        await clsOutlookExplorer.SaveEmailObjectAsync(
                            _application,
                            _outlookItem.Item,
                            _outlookItems,
                            _currentUser,
                            false,
                            fileName,
                            _mvTag,
                            saveLocationChanged,
                            PredictiveEmailFilingCondition.To.ToString(),
                            saveDialog.Server,
                            _outlookMefExplorer);

                        // A missing uploader or an empty upload list is treated like a user
                        // cancel, so the cleanup branch below runs.
                        if (clsOutlookExplorer.lfu == null || clsOutlookExplorer.lfu?.UploadFileInfos?.Count == 0)
                        {
                            clsOutlookExplorer.saveCancelled = true;
                        }

                        // On cancel or error, the tracking tag added by the filing step is
                        // removed, but only when a filing server, a tag and a licence whose
                        // HasLicence attribute is true are all present.
                        if (clsOutlookExplorer.saveCancelled || clsOutlookExplorer.error)
                        {
                            System.Xml.XmlDocument pefLicenceDetails = new System.Xml.XmlDocument();

                            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                                pefLicenceDetails.LoadXml(proxy.GetPEFLicenceDetails()));

                            if (!string.IsNullOrEmpty(predictiveEmailFilingServer) && !string.IsNullOrEmpty(_mvTag))
                            {
                                // Convert.ToBoolean on the attribute text accepts "True" or
                                // "False" in any case; a missing attribute would make this line
                                // throw, which the outer catch reports.
                                if (Convert.ToBoolean(pefLicenceDetails.DocumentElement?.Attributes
                                    .GetNamedItem("HasLicence").Value))
                                {
                                    try
                                    {
                                        string xml = _outlookItems.CreatePEFXML(outlookEntryDataCollection);
                                        Trace.WriteInformation("SendAndSave XML " + xml);
                                        outlookEntryDataCollection.FirstOrDefault()?
                                            .DeleteEmailTag(xml, predictiveEmailFilingServer);
                                    }
                                    catch (System.Exception ex)
                                    {
                                        // Clearing the tag after a failed delete leaves only the
                                        // logged error; the item is still disposed and the method
                                        // returns.
                                        _mvTag = string.Empty;
                                        Trace.WriteError($"Error when deleting tracking tag from item with subject {_outlookItem.Subject}: {ex}");
                                    }
                                }
                            }

                            // The wrapped item is disposed on this path, so nothing below uses it
                            // after a cancelled or failed save.
                            _outlookItem.Dispose();

                            return;
                        }

                        // Addendum and deletion only apply to items that were already sent when
                        // the save started and still have an entry id.
                        if (isSent && !string.IsNullOrEmpty(_outlookItem.EntryID))
                        {
                            Addendums addendum = new Addendums();

                            try
                            {
                                addendum.AddAddendum(_outlookItem, ListFullUrl, tagDictionary);
                            }
                            catch (System.Exception ex)
                            {
                                Trace.WriteError(ex.ToString());

                                // Only an inner exception whose message contains "permission" gets
                                // the specific addendum-permission message; every other failure
                                // shows the generic error.
                                if (ex.InnerException != null && ex.InnerException.Message.Contains("permission"))
                                {
                                    DMFMessageBox.ShowMessage(DMFLanguageCentre._AddendumPermissionEx());
                                }
                                else
                                {
                                    DMFMessageBox.ShowError();
                                }
                            }

                            // Deletion also requires the DeleteOnSave setting; it happens after
                            // the addendum step whether or not that step failed.
                            if (CanDeleteEmailAfterUpload())
                            {
                                _outlookItem.Delete();
                            }
                        }

                        clsOutlookExplorer.Dispose();
                        clsOutlookExplorer = null;
                        tagDictionary = null;
                    }
                }
                else
                {
                    // When the filing step gave no data, the save goes to the parameterless
                    // SaveAsync overload.
                    await SaveAsync();
                }

                // clean-up
                clsOutlook = null;
                outlookEntryDataCollection = null;
            }
            catch (System.Exception ex)
            {
                Trace.WriteError(ex);
                DMFMessageBox.ShowError();
            }
        }

        /// <summary>
        /// Returns the cancel flag for the send: true when the item is already in the local cache
        /// or when the user cancelled with no outgoing rule match.
        /// </summary>
        private async Task<bool> ExecuteSendAndSaveAsync(string entryId, string subject)
        {
            _messageIdentifier = GetMessageIdentifier(_outlookItem);

            Trace.WriteInformation($"Save on Send - OutlookApplication_ItemSend - EntryId: {entryId}, Subject: {subject}");

            bool isEntryIdInCache = false;

            if (!string.IsNullOrEmpty(entryId))
            {
                // Any non-empty string from the cache query counts as a hit; an empty entry id
                // skips the query and is treated as not cached.
                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                    isEntryIdInCache = !string.IsNullOrEmpty(proxy.IsEntryIdInCache(entryId, subject, DateTime.Now)));
            }

            bool result;

            if (!isEntryIdInCache)
            {
                // The tuple gives whether the save was cancelled and whether an outgoing rule
                // matched; UpdateEntryIdInCache turns both into the cache update and the result.
                var (cancelled, outgoingRuleMatch) = await SendAndSaveItemAsync(true);
                result = UpdateEntryIdInCache(cancelled, outgoingRuleMatch, entryId, subject);
            }
            else
            {
                // A cached id means the email was not submitted, so the send is cancelled, the
                // entry is removed from the cache and the user is told.
                result = true;

                // remove from collection as email was not submitted
                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                    proxy.UpdateEntryIdToCache(entryId, subject, DateTime.Now, "Delete"
                        , _saveOnSendOperation.ToString()));

                Trace.WriteInformation($"Save on Send - There is an issue retrieving the email and operation may not have been completed - EntryId: {entryId}, Subject: {subject}");

                DMFMessageBox.ShowInformation(System.Windows.Application.Current.Resources["_DMF_SaveOnSendError"].ToString());
            }

            return result;
        }

        /// <summary>
        /// Returns true only for a cancel with no rule match; the caller uses it as the send's
        /// cancel flag.
        /// </summary>
        private bool UpdateEntryIdInCache(bool cancelled, bool outgoingRuleMatch, string entryId, string subject)
        {
            bool err = false;

            // Cancelled with no rule: the entry is removed with "Delete" and the send is
            // cancelled.
            if (cancelled && !outgoingRuleMatch)
            {
                err = true;

                Trace.WriteInformation($"Save on Send cancelled - OutlookApplication_ItemSend - EntryId: {entryId}, Subject: {subject}");

                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                    proxy.UpdateEntryIdToCache(entryId, subject, DateTime.Now, "Delete"
                        , _saveOnSendOperation.ToString()));
                return err;
            }
            
            // Cancelled but a rule matched: the entry is recorded under ProcessOutgoingRule
            // instead of the current operation, and sending goes ahead.
            if (cancelled)
            {
                Trace.WriteInformation($"Save on Send - Process Outgoing Rule - OutlookApplication_ItemSend - EntryId: {entryId}, Subject: {subject}");

                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                    proxy.UpdateEntryIdToCache(entryId, subject, DateTime.Now, "Add"
                        , SaveOnSendOperation.ProcessOutgoingRule.ToString()));

                return err;
            }

            // Not cancelled: the entry is recorded under the current operation and the send goes
            // ahead.
            Trace.WriteInformation($"Sending to commence - OutlookApplication_ItemSend -EntryId: {entryId}, Subject: {subject}");

            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                        proxy.UpdateEntryIdToCache(entryId, subject, DateTime.Now, "Add"
                            , _saveOnSendOperation.ToString()));

            return err;
        }

        /// <summary>
        /// Turns the callback-style ProcessEmailsAsync into an awaitable task.
        /// </summary>
        private Task<IList<IOutlookData>> ProcessPEFPreOperationsAsync(
            RallaVik.DMF.Extensibility.PEF.IOutlookItems outlookItems, 
            string fieldCondition, 
            string predictiveEmailFilingServer,
            string retainExistingLocation,
            bool isAutomaticFiling)
        {
            // The returned task finishes only when ProcessEmailsAsync, or something it starts,
            // completes this completion source, so awaiting it waits on that side.
            RemoteTaskCompletionSource<IList<IOutlookData>> tcs = new RemoteTaskCompletionSource<IList<IOutlookData>>();

            outlookItems.ProcessEmailsAsync(
                fieldCondition,
                predictiveEmailFilingServer,
                retainExistingLocation,
                isAutomaticFiling,
                tcs
            );

            return tcs.Task;
        }

        /// <summary>
        /// True means the save dialog should not be shown for this item's message class.
        /// </summary>
        private static bool SkipSaveForOutlookItem(OutlookItem outlookItem)
        {
            try
            {
                // The message class match ignores case; both out flags from the configuration
                // loader are discarded.
                SaveOnSendConfiguration outlookItemMessageClass = SaveOnSendConfigurationHelper
                    .LoadSaveOnSendConfiguration(out bool _, out bool _).FirstOrDefault(m
                        => m.MessageClassName.Equals(outlookItem.MessageClass, StringComparison.OrdinalIgnoreCase));

                // A class missing from the configuration is skipped, and so is one that is listed
                // but not selected; only a listed, selected class leads to the dialog.
                return outlookItemMessageClass == null || !outlookItemMessageClass.IsSelected;
            }
            catch (System.Exception ex)
            {
                // On any failure the method returns false, so the item still goes through the save
                // step.
                Trace.WriteWarning($"Exception occurred while trying to determine whether OutlookItem with subject '{outlookItem.Subject}' " +
                                   $"triggers save dialog: {ex}");

                // play it safe, don't skip the item processing
                return false;
            }
        }

        /// <summary>
        /// Checks whether the email file name lacks an extension matching the configured email format
        /// (.eml or .msg); a .pdf extension is also accepted. A file name without extension is always missing one.
        /// </summary>
        /// <param name="fileName">File name to be saved</param>
        /// <returns>True if extension should be added</returns>
        private static bool IsMissingEmailFileExtension(string fileName)
        {
            // Path.HasExtension returns false for a trailing dot, so "Budget." counts as missing
            // one; the extension is compared without its dot and in lower case, so ".PDF" matches
            // "pdf".
            var nameExtension = Path.GetExtension(fileName)?.Trim('.').ToLowerInvariant();
            var hasFileExtension = Path.HasExtension(fileName);

            // add extension to file name if needed
            return hasFileExtension
                ? (DMFSettings.Current.SaveEmailsAsEml.Value
                    ? nameExtension != "eml" && nameExtension != "pdf"
                    : nameExtension != "msg" && nameExtension != "pdf")
                : true;

        }

        /// <summary>
        /// Determines whether the item has already been sent
        /// </summary>
        /// <param name="item">Outlook item</param>
        /// <returns>True if has been sent ('Sent' property is true or SentOn date field is not the default value)</returns>
        private static bool HasItemBeenSent(object item)
        {
            if (item is MailItem mailItem)
            {
                return mailItem.Sent;
            }

            // PostItem has no Sent property, so an unset SentOn (DateTime.MinValue or a far-future
            // placeholder) is taken to mean not sent.
            if (item is PostItem postItem)
            {
                return postItem.SentOn != DateTime.MinValue && postItem.SentOn <= DateTime.Now;
            }

            // Only MailItem, PostItem and MeetingItem are checked; every other type counts as not
            // sent.
            return item is MeetingItem meetingItem && meetingItem.Sent;
        }

        /// <summary>
        /// Get Subject and EntryId - if no sbject a default of empty
        /// </summary>
        /// <param name="item">Outlook item</param>
        /// <param name="entryId">EntryId</param>
        /// <returns>Subject</returns>
        private static string GetSubjectAndEntryId(object item, out string entryId)
        {
            string subject = string.Empty;
            entryId = string.Empty;

            // Each case reads the same two properties because the interop item interfaces have no
            // shared base type that exposes Subject and EntryID.
            switch (item)
            {
                case MailItem emailItem:
                    subject = emailItem.Subject;
                    entryId = emailItem.EntryID;
                    break;

                case NoteItem noteItem:
                    subject = noteItem.Subject;
                    entryId = noteItem.EntryID;
                    break;

                case PostItem postItem:
                    subject = postItem.Subject;
                    entryId = postItem.EntryID;
                    break;

                case TaskItem taskItem:
                    subject = taskItem.Subject;
                    entryId = taskItem.EntryID;
                    break;

                case TaskRequestItem taskRequestItem:
                    subject = taskRequestItem.Subject;
                    entryId = taskRequestItem.EntryID;
                    break;

                case TaskRequestAcceptItem taskRequestAcceptItem:
                    subject = taskRequestAcceptItem.Subject;
                    entryId = taskRequestAcceptItem.EntryID;
                    break;

                case TaskRequestDeclineItem taskRequestDeclineItem:
                    subject = taskRequestDeclineItem.Subject;
                    entryId = taskRequestDeclineItem.EntryID;
                    break;

                case TaskRequestUpdateItem taskRequestUpdateItem:
                    subject = taskRequestUpdateItem.Subject;
                    entryId = taskRequestUpdateItem.EntryID;
                    break;

                case ContactItem contactItem:
                    subject = contactItem.Subject;
                    entryId = contactItem.EntryID;
                    break;

                case AppointmentItem appointmentItem:
                    subject = appointmentItem.Subject;
                    entryId = appointmentItem.EntryID;
                    break;

                case ReportItem reportItem:
                    subject = reportItem.Subject;
                    entryId = reportItem.EntryID;
                    break;

                case MeetingItem meetingItem:
                    subject = meetingItem.Subject;
                    entryId = meetingItem.EntryID;
                    break;

                // Unknown types are logged and both values stay empty strings.
                default:
                    Trace.WriteInformation($"OutlookApplication_ItemSend - Unknown Item Type: {item.GetType()}");
                    break;
            }

            return subject;
        }

        /// <summary>
        /// Personal rules count only when the SaveOnSend setting is on; corporate rules are checked
        /// when the personal check finds nothing and corporate filing is enabled.
        /// </summary>
        private static async Task<bool> HasPersonalOutgoingRuleMatchAsync(object item)
        {
            try
            {
                if (DMFSettings.Current.SaveOnSend.Value
                    && HasPersonalRuleMatch(item))
                {
                    return true;
                }

                if (IsCorporateEmailFilingEnabled())
                {
                    return await HasCorporateRuleMatchAsync(item);
                }
            }
            catch (System.Exception ex)
            {
                // Any failure while matching is logged and treated as no match.
                Trace.WriteWarning(
                    $"Exception occurred while trying to determine whether there is an outgoing rule match: {ex}");
                return false;
            }

            return false;
        }

        /// <summary>
        /// Corporate filing needs both the enable flag and a non-empty rules file path.
        /// </summary>
        private static bool IsCorporateEmailFilingEnabled()
        {
            return DMFSettings.Current.EnableCorporateFilingRules.Value &&
                   !string.IsNullOrEmpty(DMFSettings.Current.CorporateRulesFilePath.Value);
        }

        private static bool HasPersonalRuleMatch(object item)
        {
            bool ruleFound = false;

            string saveOnSendRules = DMFSettings.Current.SaveOnSendRules.Value;
            RuleSet outgoingRuleset = null;

            // Blank or whitespace-only rule XML means no personal rules, so there is no match.
            if (string.IsNullOrWhiteSpace(saveOnSendRules))
            {
                return false;
            }

            // A null result from deserialization is handled by the null check below and gives no
            // match.
            outgoingRuleset = GetCurrentRuleSet(saveOnSendRules);

            WorkflowOutlookItem wfOutlookItem = new WorkflowOutlookItem(item);

            if (outgoingRuleset?.Rules != null)
            {
                // Each rule is validated and executed on its own in a one-rule RuleSet, so a
                // faulty rule cannot stop the others from being evaluated.
                foreach (System.Workflow.Activities.Rules.Rule rule in outgoingRuleset.Rules)
                {
                    RuleSet ruleset = new RuleSet();
                    ruleset.Rules.Add(rule);

                    try
                    {
                        // Validation uses the workflow item's runtime type, so each rule must
                        // refer to members of that type.
                        RuleValidation rv = new RuleValidation(wfOutlookItem.GetType(), null);
                        ruleset.Validate(rv);

                        RuleExecution re = new RuleExecution(rv, wfOutlookItem);
                        ruleset.Execute(re);

                        // A rule counts as a match if running it leaves a non-empty Location on
                        // the workflow item; the first match ends the loop.
                        if (!string.IsNullOrEmpty((re.ThisObject as WorkflowOutlookItem)?.Location))
                        {
                            ruleFound = true;
                            break;
                        }
                    }
                    catch
                    {
                        // A rule that fails validation or execution is treated as not matching,
                        // and the loop moves on to the next rule.
                        ruleFound = false;
                    }
                }
            }

            return ruleFound;
        }

        /// <summary>
        /// Accepts two stored formats: text starting with "&lt;RuleSet" is read as a serialized
        /// RuleSet, and anything else goes through the outgoing workflow rules deserializer.
        /// </summary>
        private static RuleSet GetCurrentRuleSet(string xmlFromReg)
        {
            RuleSet ruleSet = null;

            try
            {
                if (xmlFromReg.StartsWith("<RuleSet"))
                {
                    ruleSet = WorkflowHelper.DeserializeRuleSet(xmlFromReg);
                }
                else
                {
                    ruleSet = ((IWorkflowRules)new OutgoingWorkflowRules()).DeserializeWorkflowRules(xmlFromReg).GetWorkflowRuleset();
                }
            }
            catch (System.Exception ex)
            {
                // On failure the method returns null, which the caller treats as having no
                // personal rules.
                Trace.WriteWarning($"Failed to deserialize personal rules: {ex}");
            }

            return ruleSet;
        }

        private static async Task<bool> HasCorporateRuleMatchAsync(object item)
        {
            IList<(IMatchedRule MatchedRule, RuleSaveLocation SaveLocation)> matchedRules =
                await EmailFilingUtilities.MatchCorporateEmailFilingRulesAsync(
                    new WorkflowOutlookItem(item), RuleScope.Outgoing);

            // A match needs at least one matched rule with a non-empty save path; a null result
            // gives false.
            return matchedRules != null && matchedRules.Any(m => !string.IsNullOrEmpty(m.SaveLocation?.Path));
        }

        private void SendEmailItem(bool outgoingRuleMatch)
        {
            // When a rule matched or a filing tag is present, a failed send asks the user with
            // OK/Cancel and retries once on OK; an exception from the retry is not caught here.
            if (outgoingRuleMatch || !string.IsNullOrEmpty(_mvTag))
            {
                try
                {
                    _outlookItem.Send();
                }
                catch
                {
                    if (DMFMessageBox.ShowOkCancel(System.Windows.Application.Current.Resources
                                ["_DMF_SendAndSaveEmailMatchesFilingRule"].ToString())
                        == System.Windows.Forms.DialogResult.OK)
                    {
                        _outlookItem.Send();
                    }
                }
            }
            else
            {
                // With no rule and no tag, Send is called directly and any exception goes to the
                // caller.
                _outlookItem.Send();
            }
        }

        /// <summary>
        /// Looks up filing tags in the item's conversation topic, builds email properties with the
        /// matches, adds filingTag as the tracking tag, and writes the result back through the item
        /// collection.
        /// </summary>
        private async Task RemoveFilingTagFromConversationTopicAsync(string filingTag, string predictiveEmailFilingServer)
        {
            var outlookItem = new WorkflowOutlookItem(_outlookItem.item);

            var matchedTags =
                await EmailFilingUtilities.FindFilingTagsInConversationTopicAsync(outlookItem, filingTag,
                    RulesProvider.SaveOnSend, false);

            IEmailProperties emailProperties =
                DMFOutlookCore.Utils.GetEmailProperties(outlookItem.Item, _currentUser, matchedTags);

            EmailFilingUtilities.AddMvTrackingTagToEmailProperties(RulesProvider.SaveOnSend, filingTag,
                emailProperties);

            List<IEmailProperties> emailPropertiesList = new List<IEmailProperties> { emailProperties };
            // The active explorer's current folder supplies the folder and store ids for the
            // property write.
            MAPIFolder currentFolder = _application.ActiveExplorer().CurrentFolder;

            _outlookItems.SetEmailProperties(emailPropertiesList, currentFolder.EntryID,
                _application.GetNamespace("MAPI"),
                currentFolder.StoreID,
                predictiveEmailFilingServer,
                DMFSettings.Current.PredictiveEmailFilingType.Value.ToString());
        }

        /// <summary>
        /// Create and show SaveDialog
        /// </summary>
        /// <param name="fileName">File save name</param>
        /// <param name="outlookEntryData">File save dialog data after tagging</param>
        /// <returns>SaveDialog</returns>
        private static SaveDialog ShowSaveDialog(string fileName, IOutlookData outlookEntryData)
        {
            // Passes the filing entry's saved location as the dialog's starting location and hides
            // the do-not-save button; the caller must close the returned dialog.
            SaveDialog saveDialog = CreateSaveDialog(fileName, outlookEntryData, outlookEntryData.SavedLocation, false);

            saveDialog.ShowDialog();

            return saveDialog;
        }

        /// <summary>
        /// Create SaveDialog
        /// </summary>
        /// <param name="fileName">File save name</param>
        /// <param name="outlookData">File save dialog data after tagging</param>
        /// <param name="saveLocation">Selected save location</param>
        /// <param name="showDoNotSaveButton">Whether the do not save button is shown</param>
        /// <returns>SaveDialog</returns>
        private static SaveDialog CreateSaveDialog(string fileName, IOutlookData outlookData, string saveLocation, bool showDoNotSaveButton)
        {
            // A blank location gives no starting location instead of an invalid Uri.
            Uri lastLocation = string.IsNullOrWhiteSpace(saveLocation)
                ? null
                : UrlUtility.CreateUri(saveLocation);

            List<string> emailTypes = RallaVik.DMF.WPFExtensions.Outlook.EmailUtility.GetEmailFileTypes();

            return new SaveDialog(fileName,
                DMFSettings.Current.LockEmailFormat.Value,
                emailTypes,
                showDoNotSaveButton,
                outlookData,
                null,
                lastLocation);
        }

        /// <summary>
        /// Adds without a duplicate check, unlike AddTempIdsToUnsentEntryIds.
        /// </summary>
        private static void AddEntryIdToUnsentEntryIds(string entryId)
        {
            s_unsentEntryIds.Add(entryId);
        }

        private static void AddTempIdsToUnsentEntryIds(List<string> tempIds)
        {
            foreach (var idToAdd in tempIds)
            {
                // The check and the Add are two separate calls, so duplicates are skipped for
                // sequential calls on the shared bag.
                if (!s_unsentEntryIds.Contains(idToAdd))
                {
                    s_unsentEntryIds.Add(idToAdd);
                }
            }
        }

        /// <summary>
        /// Builds _formattedFileName from the item, strips a leading "DRAFT_", applies the server's
        /// invalid-character patterns when that setting is on, and always appends the configured
        /// extension.
        /// </summary>
        private void SetFormattedEmailFileName()
        {
            DMFOutlookCore.clsOutlook clsOutlook = new DMFOutlookCore.clsOutlook();
            _formattedFileName = clsOutlook.GetFormattedFilename(_outlookItem, false, ref _sentOnNowValue, "");

            // remove "DRAFT_" prefix
            if (_formattedFileName.StartsWith("DRAFT_"))
            {
                // Removes the six characters of "DRAFT_": "DRAFT_Budget" becomes "Budget".
                _formattedFileName = _formattedFileName.Remove(0, 6);
            }

            if (DMFSettings.Current.RemoveInvalidChars.Value)
            {
                var patternCollection = string.IsNullOrWhiteSpace(ListFullUrl)
                    ? null
                    : ServerCollection.Current[new Uri(ListFullUrl).GetLeftPart(UriPartial.Authority)];

                _formattedFileName = DMFStringProcessing.RemoveInvalidCharacters(_formattedFileName, patternCollection);
            }

            // add extension to file name if needed
            string ext = DMFSettings.Current.SaveEmailsAsEml.Value ? ".eml" : ".msg";
            // The extension is appended without checking for an existing one: "Budget." becomes
            // "Budget.eml" when .eml is configured.
            _formattedFileName = _formattedFileName.TrimEnd('.') + ext;
        }

        private void UpdateEmailFileNameWithFilingTag(string fileName)
        {
            // The comparison is ordinal and case-sensitive: a name equal to the current one
            // regenerates it from the item, and any other name replaces it as given.
            if (_formattedFileName.Equals(fileName))
            {
                SetFormattedEmailFileName();
            }
            else
            {
                _formattedFileName = fileName;
            }
        }

        /// <summary>
        /// For a MailItem, reads a binary MAPI property through PropertyAccessor and converts it to
        /// a hex string; non-mail items and read failures fall back to the subject.
        /// </summary>
        private static string GetMessageIdentifier(OutlookItem outlookItem)
        {
            if (outlookItem.item is MailItem mailItem)
            {
                try
                {
                    object propVal = mailItem.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x300B0102");
                    return mailItem.PropertyAccessor.BinaryToString(propVal);
                }
                catch (System.Exception ex)
                {
                    Trace.WriteWarning($@"Failed to extract PR_SEARCH_KEY from email with subject '{outlookItem.Subject}': {ex}");

                    return outlookItem.Subject;
                }
            }

            return outlookItem.Subject;
        }

        /// <summary>
        /// Deletion after upload needs the DeleteOnSave setting, and neither the save-on-send nor
        /// the send-and-save flag may be set.
        /// </summary>
        private bool CanDeleteEmailAfterUpload()
        {
            return DMFSettings.Current.DeleteOnSave.Value && !_saveOnSend && !_sendAndSave;
        }
    }
}
