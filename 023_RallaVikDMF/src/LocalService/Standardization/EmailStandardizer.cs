/*
 * Standardizes an email file already stored in a SharePoint library. It downloads the .eml or .msg
 * file and uses Aspose.Email to read the sender, recipients, dates, subject and attachment details
 * into a string-keyed dictionary. It then writes those values into the list item's columns, sets
 * the content type and renames the file with the configured Outlook name format.
 * TryStandardizeEmailAsync drives the flow and opens the one client context that every helper
 * reuses. The item is checked out before its fields are written, checked in afterwards if it is
 * still checked out, and renamed last. Failures are traced and reported as false rather than
 * thrown, and most column writes need both an extracted value and a matching column in the content
 * type.
 */
using UrlUtility = DMFUtilities.UrlUtility;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using Aspose.Email;
using Aspose.Email.Mapi;
using DMFUtilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions.Outlook;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF;
using Microsoft.SharePoint.Client;
using File = Microsoft.SharePoint.Client.File;

namespace RallaVik.DMF.LocalService.Standardization
{
    public static class EmailStandardizer
    {
        /// <summary>
        /// Returns true only when the file exists, at least one property was extracted and the item
        /// update succeeded. Any exception, such as a license, network or server error, is traced
        /// and returns false.
        /// </summary>
        public static async Task<bool> TryStandardizeEmailAsync(string webUrl, string filePath, Guid listId, ContentTypeData emailContentType)
        {
            try
            {
                //Set Aspose Email license.
                var license = new License();
                //using net reflection to set the license from embedded resource
                var asm = Assembly.GetExecutingAssembly();
                // The license is loaded from an embedded resource on every call, before any
                // Aspose.Email type parses the message.
                license.SetLicense(asm.GetManifestResourceStream("RallaVik.DMF.LocalService.Resources.Aspose.Total.lic")); //set license.

                // The context is disposed when this block ends, so every helper below uses it only
                // while the block is open.
                using (var context = new miveRenClientContext(webUrl))
                {
                    // filePath is reduced to a server-relative URL. On SharePoint Online the
                    // decoded-path API is used, which accepts names with characters such as # or
                    // %; elsewhere the plain URL API is used. RenameEmailAsync repeats the same
                    // lookup.
                    var serverRelativeFileUrl = UrlUtility.GetServerRelativeUrlFromUrl(filePath);

                    //Get the email file from SharePoint (Outlook)
                    var email = SPOUtility.IsSharePointOnline(webUrl)
                        ? context.Web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(serverRelativeFileUrl))
                        : context.Web.GetFileByServerRelativeUrl(serverRelativeFileUrl);
                    // Only Exists and ServerRelativeUrl are requested here, for the existence
                    // check and the trace messages below.
                    context.Load(email, f => f.Exists, f => f.ServerRelativeUrl);
                    await context.ExecuteQueryAsync();

                    if (!email.Exists)
                    {
                        Trace.WriteError($"Email '{email.ServerRelativeUrl}' does not exist. Skipping standardization.");
                        return false;
                    }
                    // Only an .eml extension, in any case, selects EML parsing; every other
                    // extension, including none, is parsed as Outlook MSG.
                    var isEmlMessage = Path.GetExtension(serverRelativeFileUrl).Equals(".eml", StringComparison.OrdinalIgnoreCase);
                    //extract right properties from email
                    var emailProperties = await ExtractPropertiesFromEmailAsync(context, isEmlMessage, email);
                    // An empty dictionary means extraction stopped before any property was added,
                    // for example because the download or parsing threw.
                    if (!emailProperties.Any())
                    {
                        Trace.WriteError($"No email properties found for email '{email.ServerRelativeUrl}'. Skipping standardization.");
                        return false;
                    }

                    //Update content type on email properties so that it's filename gets standardized to the content type rules, if any. 
                    emailProperties["ContentType"] = emailContentType.Name;

                    // The formatted name comes from the dictionary, including the ContentType just
                    // set. An empty result leaves the file name unchanged, because
                    // RenameEmailAsync returns early on an empty name.
                    var emailFilename = ClsOutlookExplorerExtension.GetFormattedFilenameFromEmailProperties(DMFSettings.Current.OutlookFormat.Value,
                                                                                                            emailProperties);

                    Trace.WriteInformation("Email file name standardized to '" + emailFilename + "' using configured email file name format: '" + DMFSettings.Current.OutlookFormat.Value + "'");
                    // The original extension is kept: a formatted name 'Report' for
                    // '/sites/a/Docs/x.msg' becomes 'Report.msg'.
                    var emailFileName = !string.IsNullOrEmpty(emailFilename)
                                            ? $"{emailFilename}{Path.GetExtension(serverRelativeFileUrl)}"
                                            : string.Empty;

                    // email.ListItemAllFields has not been loaded yet;
                    // TryUpdateEmailPropertiesAsync loads it together with its file.
                    var success = await TryUpdateEmailPropertiesAsync(email.ListItemAllFields, webUrl, context, emailProperties,
                                                                                        emailFileName, emailContentType);

                    if (!success)
                    {
                        Trace.WriteError($"Failed to update properties of email '{email.ServerRelativeUrl}'.");
                        return false;
                    }
                    return true;
                }
            }
            catch (Exception ex)
            {
                Trace.WriteError(ex);
                return false;
            }
        }

        /// <summary>
        /// The steps run in order: load the item and its file, check out and capture the minor
        /// version, queue the field updates, send them along with a reload of the file, check in if
        /// still checked out, then move the file into the folder named by the item's FileDirRef.
        /// Any exception up to the rename gives false. CheckInAsync and RenameEmailAsync catch and
        /// trace their own failures, so those failures do not change the result.
        /// </summary>
        private static async Task<bool> TryUpdateEmailPropertiesAsync(ListItem listItem, string webUrl, ClientContext context,
                                                                IReadOnlyDictionary<string, object> emailProperties, string emailFileName,
                                                                ContentTypeData emailContentType)
        {
            try
            {
                context.Load(listItem);
                context.Load(listItem.File);
                context.Load(listItem.File.ListItemAllFields);
                await context.ExecuteQueryAsync();

                var spFile = listItem.File;

                // CheckOut is only queued and reaches the server with the field updates in the
                // next ExecuteQueryAsync. MinorVersion was loaded by the query above and records
                // the version before the edit.
                spFile.CheckOut();
                var minorVersion = spFile.MinorVersion;

                UpdateDefaultRallaVikEmailProperties(emailProperties, emailContentType, spFile);
                UpdateCustomEmailProperties(emailProperties, emailContentType, spFile);

                context.Load(spFile);
                await context.ExecuteQueryAsync();

                // CheckOutType comes from the reload just done; if the file is no longer checked
                // out, no check-in is attempted.
                if (spFile.CheckOutType != CheckOutType.None)
                {
                    //File is still checked out, check it in.
                    await CheckInAsync(context, minorVersion, spFile);
                }

                //Rename file based on user-set email file name format
                await RenameEmailAsync(context, webUrl, spFile.ServerRelativeUrl, emailFileName,
                                       listItem.FieldValues["FileDirRef"].ToString());
            }
            catch (Exception ex)
            {
                Trace.WriteError(ex);
                return false;
            }

            return true;
        }

        /// <summary>
        /// The check-in comment is 'Standardised' followed by the local year, month and day, with
        /// month and day unpadded, so March appears as 3 rather than 03.
        /// </summary>
        private static async Task CheckInAsync(ClientRuntimeContext context, int minorVersion, File spFile)
        {
            var dt = DateTime.Now;
            var timeStamp =$"Standardised {dt.Year}/{dt.Month}/{dt.Day}";
            try
            {
                // minorVersion 0 gives a major check-in and a positive value overwrites the
                // current minor version. A negative value queues no check-in, and the query below
                // runs with nothing to check in.
                if (minorVersion == 0)
                {
                    //No minor version, check in as major.
                    spFile.CheckIn(timeStamp, CheckinType.MajorCheckIn);
                }
                else if (minorVersion > 0)
                {
                    //Minor version exists, overwrite it.
                    spFile.CheckIn(timeStamp, CheckinType.OverwriteCheckIn);
                }
                await context.ExecuteQueryAsync();
            }
            catch (Exception ex)
            {
                // If the chosen check-in fails, a minor check-in is tried once. Its failure is
                // only traced, and the method still completes normally.
                Trace.WriteError(ex);
                try
                {
                    spFile.CheckIn(timeStamp, CheckinType.MinorCheckIn);
                    await context.ExecuteQueryAsync();
                }
                catch (Exception e2)
                {
                    Trace.WriteError(e2);
                }
            }
        }

        #region Set properties

        /// <summary>
        /// Only queues writes to the item's fields; nothing reaches the server until the caller's
        /// next ExecuteQueryAsync. Each extracted key is written to the column of the same name
        /// with an 'mv' prefix, and only if ColumnNames contains that column.
        /// </summary>
        private static void UpdateDefaultRallaVikEmailProperties(IReadOnlyDictionary<string, object> emailProperties, ContentTypeData emailContentType,
                                                                    File spFile)
        {
            var emailColumnNames = emailContentType.ColumnNames;
            SetEmailSenderAndRecipientProperties(emailProperties, spFile, emailColumnNames);
            SetDateAndTimeFields(emailProperties, spFile, emailColumnNames);

            if (emailProperties.ContainsKey("ConversationTopic"))
            {
                // Title is written without a ColumnNames check, unlike the other fields in this
                // method.
                spFile.ListItemAllFields["Title"] = emailProperties["ConversationTopic"];
                if (emailColumnNames.Contains("mvConversationTopic"))
                {
                    spFile.ListItemAllFields["mvConversationTopic"] = emailProperties["ConversationTopic"];
                }
            }

            if (emailProperties.ContainsKey("Original_x0020_FileName") && emailColumnNames.Contains("mvOriginal_x0020_FileName"))
            {
                spFile.ListItemAllFields["mvOriginal_x0020_FileName"] = emailProperties["Original_x0020_FileName"];
            }

            if (emailProperties.ContainsKey("Attach_x0020_Count") && emailColumnNames.Contains("mvAttach_x0020_Count"))
            {
                spFile.ListItemAllFields["mvAttach_x0020_Count"] = emailProperties["Attach_x0020_Count"];
            }

            if (emailProperties.ContainsKey("Attachment_x0020_Names") && emailColumnNames.Contains("mvAttachment_x0020_Names"))
            {
                spFile.ListItemAllFields["mvAttachment_x0020_Names"] = emailProperties["Attachment_x0020_Names"];
            }

            if (emailProperties.ContainsKey("MessageID") && emailColumnNames.Contains("mvMessageID"))
            {
                spFile.ListItemAllFields["mvMessageID"] = emailProperties["MessageID"];
            }

            if (emailProperties.ContainsKey("Sensitivity") && emailColumnNames.Contains("mvSensitivity"))
            {
                spFile.ListItemAllFields["mvSensitivity"] = emailProperties["Sensitivity"];
            }

            if (emailProperties.ContainsKey("Importance") && emailColumnNames.Contains("mvImportance"))
            {
                spFile.ListItemAllFields["mvImportance"] = emailProperties["Importance"];
            }

            // ContentTypeId is always set, which moves the item to the email content type even
            // when no other column matched.
            spFile.ListItemAllFields["ContentTypeId"] = emailContentType.Id;

            // One Update is queued after all the fields are set.
            spFile.ListItemAllFields.Update();
        }

        /// <summary>
        /// To and CC are cut to their first 254 characters, so a 300-character To list is stored as
        /// its first 254 characters. From, mvAuthor and BCC are written with no length limit.
        /// </summary>
        private static void SetEmailSenderAndRecipientProperties(IReadOnlyDictionary<string, object> emailProperties, File spFile,
                                                                    ICollection<string> emailColumnNames)
        {
            if (emailProperties.ContainsKey("To") && emailColumnNames.Contains("mvTo"))
            {
                // The (object) cast gives both branches the same type. The short branch stores the
                // original value rather than its string.
                spFile.ListItemAllFields["mvTo"] = emailProperties["To"].ToString().Length > 254
                                                        ? emailProperties["To"].ToString().Substring(0, 254)
                                                        : (object)emailProperties["To"];
            }

            if (emailProperties.ContainsKey("From") && emailColumnNames.Contains("mvFrom"))
            {
                spFile.ListItemAllFields["mvFrom"] = emailProperties["From"];
            }

            if (emailProperties.ContainsKey("mvAuthor") && emailColumnNames.Contains("mvAuthor"))
            {
                spFile.ListItemAllFields["mvAuthor"] = emailProperties["mvAuthor"];
            }

            if (emailProperties.ContainsKey("CC") && emailColumnNames.Contains("mvCC"))
            {
                spFile.ListItemAllFields["mvCC"] = emailProperties["CC"].ToString().Length > 254
                                                        ? emailProperties["CC"].ToString().Substring(0, 254)
                                                        : (object)emailProperties["CC"];
            }

            if (emailProperties.ContainsKey("BCC") && emailColumnNames.Contains("mvBCC"))
            {
                spFile.ListItemAllFields["mvBCC"] = emailProperties["BCC"];
            }
        }

        /// <summary>
        /// Each value is unboxed as DateTime. The extraction methods store all four keys as
        /// DateTime, so a value of any other type would throw InvalidCastException and fail the
        /// whole update.
        /// </summary>
        private static void SetDateAndTimeFields(IReadOnlyDictionary<string, object> emailProperties, File spFile, ICollection<string> emailColumnNames)
        {
            if (emailProperties.ContainsKey("ReceivedTime") && emailColumnNames.Contains("mvReceivedTime"))
            {
                spFile.ListItemAllFields["mvReceivedTime"] = (DateTime)emailProperties["ReceivedTime"];
            }

            if (emailProperties.ContainsKey("SentOn") && emailColumnNames.Contains("mvSentOn"))
            {
                spFile.ListItemAllFields["mvSentOn"] = (DateTime)emailProperties["SentOn"];
            }

            if (emailProperties.ContainsKey("Original_x0020_Created") && emailColumnNames.Contains("mvOriginal_x0020_Created"))
            {
                spFile.ListItemAllFields["mvOriginal_x0020_Created"] = (DateTime)emailProperties["Original_x0020_Created"];
            }

            if (emailProperties.ContainsKey("Original_x0020_Modified") && emailColumnNames.Contains("mvOriginal_x0020_Modified"))
            {
                spFile.ListItemAllFields["mvOriginal_x0020_Modified"] = (DateTime)emailProperties["Original_x0020_Modified"];
            }
        }

        /// <summary>
        /// Applies the user's field mapping. For each custom entry, the default entry with the same
        /// PropertyName (ignoring case) gives the dictionary key to read, and the custom FieldName
        /// gives the column to write. For example, if a custom entry maps P to column X and the
        /// default maps P to key K, the value under K goes to X when K was extracted and X is in
        /// the content type. A license error skips the whole step, including Update.
        /// </summary>
        private static void UpdateCustomEmailProperties(IReadOnlyDictionary<string, object> emailProperties, ContentTypeData emailContentType, File spFile)
        {
            //Check for custom email properties.
            var hasCustomFieldMapping = EmailFieldMappingHelper.LoadFieldMapping(out var hasCustomSetting, out var licenseError);
            if (licenseError)
            {
                return;
            }

            var contentTypeMappingFields = emailContentType.ColumnNames;
            var defaultMapping = FieldMapping.GetDefaultMapping(false);
            foreach (var fieldMapping in hasCustomFieldMapping)
            {
                var defaultFieldMapping = defaultMapping.FirstOrDefault(x => x.PropertyName.Equals(fieldMapping.PropertyName,
                                                                                                   StringComparison.OrdinalIgnoreCase));
                // Custom entries with no default counterpart, or whose default FieldName is empty,
                // are skipped because there is no key to read.
                if (defaultFieldMapping == null || string.IsNullOrEmpty(defaultFieldMapping.FieldName))
                    continue;

                if (emailProperties.ContainsKey(defaultFieldMapping.FieldName) && contentTypeMappingFields.Contains(fieldMapping.FieldName))
                {
                    spFile.ListItemAllFields[fieldMapping.FieldName] = emailProperties[defaultFieldMapping.FieldName];
                }
            }
            // Update is queued even when nothing matched, and is sent with the caller's next
            // query.
            spFile.ListItemAllFields.Update();
        }

        #endregion Set properties

        #region Email.msg properties

        /// <summary>
        /// Downloads the file into memory and parses it, reading MAPI properties first and then
        /// MailMessage properties. Any exception is traced and the properties gathered so far are
        /// returned, which may be an empty dictionary.
        /// </summary>
        private static async Task<Dictionary<string, object>> ExtractPropertiesFromEmailAsync(ClientRuntimeContext context, bool isEmlMessage,
                                                                                                File file)
        {
            var properties = new Dictionary<string, object>();
            try
            {
                using (var memoryStream = new MemoryStream())
                {
                    // OpenBinaryStream and Load are sent in one ExecuteQueryAsync; data.Value can
                    // be read only after that call.
                    var data = file.OpenBinaryStream();
                    context.Load(file);
                    await context.ExecuteQueryAsync();

                    // The stream is copied from the server's position. Its own position is
                    // reset before Load reads it.
                    await data.Value.CopyToAsync(memoryStream);
                    memoryStream.Position = 0;
                    using (var message = isEmlMessage
                                            ? MailMessage.Load(memoryStream, new EmlLoadOptions())
                                            : MailMessage.Load(memoryStream, new MsgLoadOptions()))
                    {
                        // Both extractors use Add, which throws on a duplicate key, but the two
                        // sets of keys they add do not overlap.
                        ExtractMapiMessageProperties(message, properties);
                        ExtractMailMessageProperties(message, properties);
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteError($"Exception occurred while extracting properties for email with server relative URL '{file.ServerRelativeUrl}': {ex}");
            }
            return properties;
        }

        /// <summary>
        /// Sensitivity is always added, as the text of the enum value. MessageID and
        /// Message_x0020_ID hold the same id, and Title and Original_x0020_FileName both hold the
        /// subject; each pair is added only when its value is non-empty.
        /// </summary>
        private static void ExtractMailMessageProperties(MailMessage message, IDictionary<string, object> properties)
        {
            properties.Add("Sensitivity", message.Sensitivity.ToString());
            if (!string.IsNullOrEmpty(message.MessageId))
            {
                properties.Add("MessageID", message.MessageId);
                properties.Add("Message_x0020_ID", message.MessageId);
            }
            if (!string.IsNullOrEmpty(message.Subject))
            {
                properties.Add("Title", message.Subject);
                properties.Add("Original_x0020_FileName", message.Subject);
            }
        }

        /// <summary>
        /// Converts the parsed message to a MapiMessage to read the recipient display strings and
        /// other MAPI fields. Empty strings add no key.
        /// </summary>
        private static void ExtractMapiMessageProperties(MailMessage message, IDictionary<string, object> properties)
        {
            using (var mailMessage = MapiMessage.FromMailMessage(message))
            {
                if (!string.IsNullOrEmpty(mailMessage.DisplayTo))
                {
                    properties.Add("To", mailMessage.DisplayTo);
                }
                if (!string.IsNullOrEmpty(mailMessage.DisplayCc))
                {
                    properties.Add("CC", mailMessage.DisplayCc);
                }
                if (!string.IsNullOrEmpty(mailMessage.DisplayBcc))
                {
                    properties.Add("BCC", mailMessage.DisplayBcc);
                }
                // A ClientSubmitTime of DateTime.MinValue counts as unset, so SentOn is left out.
                if (mailMessage.ClientSubmitTime != DateTime.MinValue)
                {
                    // Times are stored in local time, and the date columns are later written with
                    // these local values.
                    properties.Add("SentOn", mailMessage.ClientSubmitTime.ToLocalTime());
                }

                ExtractConversationTopic(properties, mailMessage);
                ExtractSenderName(properties, mailMessage);
                ExtractAttachmentProperties(properties, mailMessage);

                AddOtherMapiProperties(properties, mailMessage);
            }
        }

        /// <summary>
        /// Subject is used when ConversationTopic is empty. If both are empty no key is added, and
        /// Title is then left unchanged when the fields are written.
        /// </summary>
        private static void ExtractConversationTopic(IDictionary<string, object> properties, MapiMessage mailMessage)
        {
            if (!string.IsNullOrEmpty(mailMessage.ConversationTopic))
            {
                properties.Add("ConversationTopic", mailMessage.ConversationTopic);
            }
            else if (!string.IsNullOrEmpty(mailMessage.Subject))
            {
                properties.Add("ConversationTopic", mailMessage.Subject);
            }
        }

        /// <summary>
        /// SenderName is preferred and SentRepresentingName is the fallback; From and mvAuthor
        /// always receive the same name.
        /// </summary>
        private static void ExtractSenderName(IDictionary<string, object> properties, MapiMessage mailMessage)
        {
            if (!string.IsNullOrEmpty(mailMessage.SenderName))
            {
                properties.Add("From", mailMessage.SenderName);
                properties.Add("mvAuthor", mailMessage.SenderName);
            }
            else if (!string.IsNullOrEmpty(mailMessage.SentRepresentingName))
            {
                properties.Add("From", mailMessage.SentRepresentingName);
                properties.Add("mvAuthor", mailMessage.SentRepresentingName);
            }
        }

        /// <summary>
        /// Inline attachments are excluded: two attached files and one inline image give
        /// Attach_x0020_Count "2" and names such as "a.pdf,b.docx". With no attachments that are
        /// not inline, neither key is added.
        /// </summary>
        private static void ExtractAttachmentProperties(IDictionary<string, object> properties, MapiMessage mailMessage)
        {
            if (mailMessage.Attachments != null && mailMessage.Attachments.Count > 0)
            {
                var attachments = mailMessage.Attachments.Where(attachment => attachment.IsInline == false).ToList();
                var count = attachments.Count();
                if (count > 0)
                {
                    properties.Add("Attach_x0020_Count", count.ToString());
                    properties.Add("Attachment_x0020_Names", string.Join(",", attachments.Select(x => x.FileName).ToList()));
                }
            }
        }

        /// <summary>
        /// Reads MAPI properties by tag, and adds each only when its lookup is non-null.
        /// Importance, SentOnBehalfName and Size are stored as the text from the property's
        /// ToString.
        /// </summary>
        private static void AddOtherMapiProperties(IDictionary<string, object> properties, MapiMessage mailMessage)
        {
            var receivedTimeProp = mailMessage.Properties[MapiPropertyTag.PR_MESSAGE_DELIVERY_TIME];
            if (receivedTimeProp != null)
            {
                properties.Add("ReceivedTime", receivedTimeProp.GetDateTime().ToLocalTime());
            }

            var importanceProp = mailMessage.Properties[MapiPropertyTag.PR_IMPORTANCE];
            if (importanceProp != null)
            {
                properties.Add("Importance", importanceProp.ToString());
            }

            var sentOnBehalfOf = mailMessage.Properties[MapiPropertyTag.PR_SENT_REPRESENTING_NAME];
            if (sentOnBehalfOf != null)
            {
                properties.Add("SentOnBehalfName", sentOnBehalfOf.ToString());
            }

            var creationTimeProp = mailMessage.Properties[MapiPropertyTag.PR_CREATION_TIME];
            if (creationTimeProp != null)
            {
                // CreationTime and Original_x0020_Created share the same local DateTime.
                var dateTime = creationTimeProp.GetDateTime().ToLocalTime();
                properties.Add("CreationTime", dateTime);
                properties.Add("Original_x0020_Created", dateTime);
            }

            var lastModificationTimeProp = mailMessage.Properties[MapiPropertyTag.PR_LAST_MODIFICATION_TIME];
            if (lastModificationTimeProp != null)
            {
                properties.Add("Original_x0020_Modified", lastModificationTimeProp.GetDateTime().ToLocalTime());
            }

            var sizeProp = mailMessage.Properties[MapiPropertyTag.PR_MESSAGE_SIZE];
            if (sizeProp != null)
            {
                properties.Add("Size", sizeProp.ToString());
            }
        }

        #endregion Email.msg properties

        #region Rename Email

        /// <summary>
        /// Moves the file to serverRelativeUrl + '/' + emailFileName. Overwrite replaces any
        /// existing file of that name in the folder. Here serverRelativeUrl is the item's folder
        /// from FileDirRef, so '/sites/a/Docs' with 'Report.msg' gives '/sites/a/Docs/Report.msg'.
        /// An empty name returns at once, and failures are only traced.
        /// </summary>
        private static async Task RenameEmailAsync(ClientContext context, string webUrl, string fileUrl, string emailFileName, string serverRelativeUrl)
        {
            try
            {
                if (string.IsNullOrEmpty(emailFileName))
                    return;

                // fileUrl is the file's ServerRelativeUrl after check-in, looked up the same way
                // as in TryStandardizeEmailAsync.
                var serverRelativeFileUrl = UrlUtility.GetServerRelativeUrlFromUrl(fileUrl);

                var file = SPOUtility.IsSharePointOnline(webUrl)
                               ? context.Web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(serverRelativeFileUrl))
                               : context.Web.GetFileByServerRelativeUrl(serverRelativeFileUrl);

                var newFileUrl = serverRelativeUrl + "/" + emailFileName;
                file.MoveTo(newFileUrl, MoveOperations.Overwrite);
                await context.ExecuteQueryAsync();
            }
            catch (Exception e)
            {
                Trace.WriteError($"Failed to rename email with file URL'{fileUrl}' to '{emailFileName}': {e}");
            }
        }

        #endregion Rename Email
    }
}
