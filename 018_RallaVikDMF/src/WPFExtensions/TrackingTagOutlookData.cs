/*
 * Builds tag data for one Outlook email and edits bracketed tracking tags in its subject or file
 * name. The constructor takes the email's identifiers from an IEmailProperties object.
 * SetOutlookDataProperties turns those values into the key/value items that callers serialize into
 * XML for CreateEmailTag or DeleteEmailTag, both of which call the PEF service through
 * ServiceClient. ReplaceEmailTag, RemoveExistingEmailTag and RestoreOldEmailTag only rewrite
 * strings and never call the service. CanExecuteGetSuggestedLocations asks the service for the
 * custom tag prefix and compares it with the last tag in Subject.
 */
using RallaVik.DMF.Extensibility.PEF;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace RallaVik.DMF.WPFExtensions
{
    public class TrackingTagOutlookData : IOutlookData
    {
        #region Properties
        public string Subject { get; set; }
        public string FileName { get; set; }
        public string EntryId { get; set; }
        public string ExistingTagId { get; set; }
        public string NewTagId { get; set; }
        public string TrackingTagXML { get; set; }
        public string UrlDisplayName { get; set; }
        public string WebAppUrl { get; set; }
        public string SavedLibraryName { get; set; }
        public string SavedLocation { get; set; }
        public bool HasRuleMatch { get; set; }
        public IDictionary<string, string> SuggestedLocations { get; set; }
        public bool ShowSuggestedLocations { get; set; }
        public IEmailProperties EmailProperties { get; set; }
        public bool ReplaceInvalidTagLocation { get; set; }
        public bool IsExistingTagIdInvalid { get; set; }
        public bool RetainExistingPEFLocation { get; set; }

        #endregion Properties

        /// <summary>
        /// Copies EntryId, Subject and FileName once, so later changes to emailProp do not update
        /// them, but EmailProperties keeps the same object that SetOutlookDataProperties reads
        /// later.
        /// </summary>
        public TrackingTagOutlookData(IEmailProperties emailProp)
        {
            this.EntryId = emailProp.EmailProp_EntryId;
            this.Subject = emailProp.EmailProp_Subject;
            this.FileName = emailProp.EmailProp_FormattedFilename;
            this.EmailProperties = emailProp;
        }

        #region Public Methods

        /// <summary>
        /// Clone existing object
        /// </summary>
        /// <returns></returns>
        public object Clone()
        {
            //Clone
            IOutlookData cloneData = new TrackingTagOutlookData(this.EmailProperties);
            // Copies every public instance property that the clone's type also has and can write,
            // which includes any tag ids and flags set after construction.
            PropertyInfo[] props = this.GetType()
                .GetProperties(BindingFlags.IgnoreCase | BindingFlags.Public | BindingFlags.Instance);
            foreach (var prop in props)
            {
                var val = prop.GetValue(this, null);
                // The clone is always a TrackingTagOutlookData, so a property that only a subclass
                // declares finds no match here and is skipped.
                var cloneProp = cloneData.GetType().GetProperty(prop.Name,
                    BindingFlags.IgnoreCase | BindingFlags.Public | BindingFlags.Instance);
                if (cloneProp != null)
                {
                    try
                    {
                        if (cloneProp.CanWrite)
                        {
                            // The value is assigned as it is, so the clone shares the same
                            // SuggestedLocations dictionary and EmailProperties object as the
                            // source.
                            cloneProp.SetValue(cloneData, val, null);
                        }
                            
                    }
                    catch
                    {
                        // A property that fails to write is logged and left at the clone's value,
                        // and the copy goes on with the next property.
                        DMFUtilities.Trace.WriteWarning(string.Concat("Could not write property ", cloneProp.Name));
                    }
                }
            }
            return cloneData;
        }

        //Set properties of an item
        public IDictionary<string, string> SetOutlookDataProperties(string fieldCondition)
        {
            // Each part starts empty, so a value that is missing or filtered out is sent as an
            // empty string rather than left out.
            string senderName = string.Empty;
            string senderEmailAddress = string.Empty;
            string entryId = string.Empty;
            string sendToEmailAddress = string.Empty;
            string owsTo = string.Empty;
            string conversationTopic = string.Empty;
            string conversationId = string.Empty;
            //Dictionary object gets serialized into items array xml
            IDictionary<string, string> fromToDictionary = new Dictionary<string, string>();

            // If any step throws, the error is logged and the dictionary is returned with only the
            // keys added before the failure.
            try
            {
                //Get From -> owsFrom
                senderName = EmailProperties.From;
                // The From property is used first; the OWS_FROM entry in Values is only the
                // fallback when From is empty.
                if (string.IsNullOrEmpty(senderName) &&  EmailProperties.Values.ContainsKey("OWS_FROM"))
                {
                    senderName = EmailProperties.Values["OWS_FROM"].ToString();
                }

                //Get EntryId
                entryId = this.EntryId;

                //Get To -> owsTo
                if (EmailProperties != null && !string.IsNullOrEmpty(EmailProperties.To))
                {
                    // Only the first recipient is kept: a To of "a ; b" gives "a".
                    owsTo = EmailProperties.To.Split(';')[0].Trim();
                }
                else if(EmailProperties != null && EmailProperties.Values.ContainsKey("OWS_TO"))
                {
                    if (!string.IsNullOrEmpty(EmailProperties.Values.ContainsKey("OWS_TO").ToString()))
                    {
                        owsTo = EmailProperties.Values["OWS_TO"].Split(';')[0].Trim();
                    }
                }

                if (EmailProperties != null && EmailProperties.Values.ContainsKey("OWS_CONVERSATIONID"))
                {
                    if (!string.IsNullOrEmpty(EmailProperties.Values.ContainsKey("OWS_CONVERSATIONID").ToString()))
                    {
                        conversationId = EmailProperties.Values["OWS_CONVERSATIONID"];
                    }
                }

                if (EmailProperties != null && EmailProperties.Values.ContainsKey("OWS_CONVERSATIONTOPIC"))
                {
                    if (!string.IsNullOrEmpty(EmailProperties.Values.ContainsKey("OWS_CONVERSATIONTOPIC").ToString()))
                    {
                        conversationTopic = EmailProperties.Values["OWS_CONVERSATIONTOPIC"];
                    }
                }

                //Assign SMTP TO and From
                sendToEmailAddress = (fieldCondition == PredictiveEmailFilingCondition.To.ToString()) ? EmailProperties.Values["OWS_SMTP_TO"] : string.Empty;
                // Together with the SMTP address above, only the side that matches fieldCondition
                // is kept: with "To", From and SmtpFrom are empty, with "From", To and SmtpTo are
                // empty, and with any other condition all four are empty.
                owsTo = (fieldCondition == PredictiveEmailFilingCondition.To.ToString()) ? owsTo : string.Empty;
                senderEmailAddress = (fieldCondition == PredictiveEmailFilingCondition.From.ToString()) ? EmailProperties.Values["OWS_SMTP_FROM"] : string.Empty;
                senderName = (fieldCondition == PredictiveEmailFilingCondition.From.ToString()) ? senderName : string.Empty;

                //Construct items Array XML
                fromToDictionary.Add("From", senderName);
                fromToDictionary.Add("SmtpFrom", senderEmailAddress);
                fromToDictionary.Add("To", owsTo);
                fromToDictionary.Add("SmtpTo", sendToEmailAddress);
                fromToDictionary.Add("EntryId", entryId);
                fromToDictionary.Add("TagId", string.Empty); //Default Tracking tag
                fromToDictionary.Add("Subject", this.Subject);
                fromToDictionary.Add("Condition", fieldCondition);
                // PEFType is the runtime type's short name, e.g.
                // "RallaVik.DMF.WPFExtensions.TrackingTagOutlookData" gives
                // "TrackingTagOutlookData". A subclass sends its own name.
                if (!string.IsNullOrEmpty(this.GetType().ToString()) && this.GetType().ToString().Contains('.'))
                {
                    fromToDictionary.Add("PEFType", this.GetType().ToString().Substring(this.GetType().ToString().LastIndexOf('.') + 1)); //UI for Outlook
                }
                else
                {
                    fromToDictionary.Add("PEFType", this.GetType().ToString()); //UI for Outlook
                }
                // TagId is left empty and OverrideTag is "false" every time this runs.
                fromToDictionary.Add("OverrideTag", "false");
                fromToDictionary.Add("ConversationId", conversationId);
                fromToDictionary.Add("ConversationTopic", conversationTopic);
            }
            catch (Exception EX)
            {
                DMFUtilities.Trace.WriteError("SetOutlookDataProperties - Setting of item array - " + EX.ToString());
            }

            // On success the dictionary holds twelve keys, in the order they were added.
            return fromToDictionary;
        }
        /// <summary>
        /// Sends the serialized items to the tracking server and returns the service's reply, which
        /// callers treat as the tag.
        /// </summary>
        public string CreateEmailTag(string itemsXml, string trackingServer)
        {
            var result = string.Empty;
            try
            {
                ServiceClient.PEFService.RunOnChannel(proxy => { result = proxy.CreateEmailTag(trackingServer, itemsXml); });
                // The service reports errors inside its reply text, so an empty reply, or one
                // containing "SoapException" or "WebException", counts as a failure.
                if (string.IsNullOrEmpty(result) || result.Contains("SoapException") || result.Contains("WebException"))
                {
                    result = string.Empty;
                    throw new Exception($"TrackingTagOutlookData - Failed to add tracking tag");
                }
            }
            catch (Exception EX)
            {
                DMFUtilities.Trace.WriteError(EX.ToString());
                // The error is logged and then passed to the caller, so a failure never returns an
                // empty string.
                throw EX;
            }

            return result;
        }

        /// <summary>
        /// Adds or Replaces tags in the subject of the outlook message.
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="newMvTag"></param>
        /// <param name="oldMvTag"></param>
        /// <returns></returns>
        /// 10.3.9.8: return original subject w/o tag if newMvTag is null or empty
        public string ReplaceEmailTag(string fileName, string newMvTag, string oldMvTag, bool hasExistingTag)
        {
            //Note: hasExistingTag flag is true when existing tag is marked as retain on PEF service or when override defaults enabled.
            var originalSubject = fileName;
            try
            {
                try
                {
                    // A name ending in ".msg", matched without regard to case, loses its extension
                    // first, and originalSubject then holds that shortened name.
                    if (System.IO.Path.HasExtension(fileName) && System.IO.Path.GetExtension(fileName).ToLowerInvariant().Trim('.') == "msg")
                    {
                        fileName = System.IO.Path.GetFileNameWithoutExtension(fileName);
                        originalSubject = fileName;
                    }
                }
                catch (Exception EX)
                {
                    DMFUtilities.Trace.WriteError(EX.ToString());
                    originalSubject = fileName;
                }

                // 10.3.9.8: Return file name w/o tag if newMvTag is null or empty.
                if (string.IsNullOrEmpty(newMvTag))
                {
                    // With no new tag the subject comes back unchanged apart from the removed
                    // extension.
                    return originalSubject;
                }
                // This branch runs when the caller says a tag already exists or the new tag is
                // already present; otherwise the else below simply appends the tag.
                if (hasExistingTag || (!hasExistingTag && fileName.Contains($"[{newMvTag}]")))
                {
                    try
                    {
                        int idx = 0;
                        if (fileName.Contains($"["))
                        {
                            idx = 0;

                            // Only the last "[old]" is swapped: "Report [A-1]" with old "A-1" and
                            // new "B-2" gives "Report [B-2]".
                            if (fileName.Contains($"[{oldMvTag}]"))//Override Old Tag with User Selected Tag
                            {
                                string replacedString = $"[{oldMvTag}]";
                                idx = fileName.LastIndexOf(replacedString);
                                string leading = fileName.Substring(0, idx);
                                string trailing = fileName.Substring(idx);
                                trailing = trailing.Remove(0, replacedString.Length);
                                trailing = trailing.Insert(0, $"[{newMvTag}]");
                                fileName = $"{leading}{trailing}";
                            }
                            else if (!fileName.Contains($"[{newMvTag}]"))
                            {
                                // When the old tag is absent, the last bracketed segment is taken
                                // to be the tag and replaced: in "Report [X-9] notes", '[' is at 7
                                // and ']' is 4 further on, so Remove(7, 5) and Insert give "Report
                                // [B-2] notes".
                                idx = fileName.LastIndexOf('[');
                                // A '[' at index 0 is not treated as a tag, so the new tag is
                                // appended after a length check instead.
                                if (idx > 0)
                                {

                                    var endIdx = fileName.Substring(idx).IndexOf(']');
                                    if (endIdx > 0)
                                    {
                                        fileName = fileName.Remove(idx, endIdx + 1);
                                    }
                                    else
                                    {
                                        // A '[' with no closing ']' is removed together with
                                        // everything after it before the tag is inserted.
                                        fileName = fileName.Remove(idx);
                                    }

                                    fileName = fileName.Insert(idx, $"[{newMvTag}]");
                                }
                                else
                                {
                                    var len = fileName.Length + newMvTag.Length + 3;
                                    // len counts the name, the tag and three characters for the
                                    // space and brackets; above 124 the Remove index works out to
                                    // 124, so a 130-character name with a 14-character tag keeps
                                    // its first 124 characters, then " [tag]" is added.
                                    if (len > 124)
                                    {
                                        fileName = fileName.Remove(len - (len - 124));
                                    }
                                    fileName = fileName + $" [{newMvTag}]";
                                }
                            }
                        }
                        else
                        {
                            var len = fileName.Length + newMvTag.Length + 3;
                            if (len > 124)
                            {
                                fileName = fileName.Remove(len - (len - 124));
                            }
                            var tag = $" [{newMvTag}]";
                            fileName = fileName + tag;
                        }

                    }
                    catch (Exception)
                    {
                        //Bad Tag example:  Hii [MV-FMVR-KIHE-3091] 
                        if (fileName.LastIndexOf('[') <= 0)
                        {
                            // On an error while editing, a name with no '[' after its first
                            // character is rebuilt from the name without extension plus the new
                            // tag; otherwise fileName is returned as it stood when the error
                            // happened.
                            var len = originalSubject.Length + newMvTag.Length + 3;
                            if (len > 124)
                            {
                                originalSubject = originalSubject.Remove(len - (len - 124));
                            }
                            fileName = originalSubject + $" [{newMvTag}]";
                        }

                    }
                }
                else
                {
                    // No existing tag and no copy of the new tag, so the tag is appended after the
                    // same 124-character check.
                    var len = fileName.Length + newMvTag.Length + 3;
                    if (len > 124)
                    {
                        fileName = fileName.Remove(len - (len - 124));
                    }
                    var tag = $" [{newMvTag}]";
                    fileName = fileName + tag;
                }
            }
            catch (Exception EX)
            {
                DMFUtilities.Trace.WriteError(EX.ToString());
                // For any other failure, the tag is appended to the name without extension, with
                // no length check.
                fileName = originalSubject + $" [{newMvTag}]";
            }
            return fileName;
        }

        /// <summary>
        /// Removes the tags in the subject of the outlook message.
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="mvTag"></param>
        /// <returns></returns>
        public string RemoveExistingEmailTag(string fileName, string mvTag)
        {
            // Removes only the last "[mvTag]" and trims the result: "Report [A-1]" with "A-1"
            // gives "Report". A name without that tag comes back unchanged except for a removed
            // ".msg".
            var originalSubject = fileName;
            try
            {
                if (System.IO.Path.HasExtension(fileName) && System.IO.Path.GetExtension(fileName).ToLowerInvariant().Trim('.') == "msg")
                {
                    fileName = System.IO.Path.GetFileNameWithoutExtension(fileName);
                    originalSubject = fileName;
                }
                if (fileName.Contains($"["))
                {
                    int idx = 0;

                    if (fileName.Contains($"[{mvTag}]"))
                    {
                        string replacedString = $"[{mvTag}]";
                        idx = fileName.LastIndexOf(replacedString);
                        string leading = fileName.Substring(0, idx);
                        string trailing = fileName.Substring(idx);
                        trailing = trailing.Remove(0, replacedString.Length);
                        fileName = $"{leading}{trailing}";
                        fileName = fileName.Trim();
                    }

                }
            }
            catch (Exception EX)
            {
                DMFUtilities.Trace.WriteError(EX.ToString());
                // On error the name is returned without the tag removed, but the ".msg" extension
                // stays removed if that step had finished.
                fileName = originalSubject;
            }
            return fileName;
        }

        /// <summary>
        /// Calls the Service Api to delete items array XML
        /// </summary>
        /// <param name="itemsXml"></param>
        /// <param name="trackingServer"></param>
        public void DeleteEmailTag(string itemsXml, string trackingServer)
        {
            var result = string.Empty;
            try
            {
                // Uses the same reply checks as CreateEmailTag; success returns nothing, and only
                // failures reach the caller.
                ServiceClient.PEFService.RunOnChannel(proxy => { result = proxy.DeleteEmailTag(trackingServer, itemsXml); });
                if (string.IsNullOrEmpty(result) || result.Contains("SoapException") || result.Contains("WebException"))
                {
                    result = string.Empty;
                    throw new Exception($"TrackingTagOutlookData - Failed to delete tracking tag");
                }
            }
            catch (Exception EX)
            {
                // Unlike CreateEmailTag, the failure is passed on without being logged here.
                throw EX;
            }
        }

        /// <summary>
        /// Fetch previous subject
        /// </summary>
        /// <param name="subject"></param>
        /// <param name="oldMvTag"></param>
        /// <param name="newMvTag"></param>
        /// <returns></returns>
        public string RestoreOldEmailTag(string subject, string oldMvTag, string newMvTag)
        {
            string originalSubject = subject;
            try
            {
                if (subject.Contains($"["))
                {
                    string searchString = $"[{newMvTag}]";
                    // The new tag is only acted on when it is found after index 0; a subject that
                    // starts with the tag stays as it is.
                    int idx = subject.LastIndexOf($"{searchString}");
                    if (idx > 0)
                    {
                        if (string.IsNullOrEmpty(oldMvTag))
                        {
                            // String.Replace changes every copy of "[new]" in the subject, not
                            // only the one found at idx. "Report [B-2]" with old "A-1" gives
                            // "Report [A-1]", and with an empty old tag it gives "Report".
                            originalSubject = subject.Replace(subject.Substring(idx, searchString.Length), string.Empty);
                        }
                        else
                        {
                            originalSubject = subject.Replace(subject.Substring(idx, searchString.Length), $"[{oldMvTag}]");
                        }
                    }
                    else
                    {
                        originalSubject = subject;
                    }
                }
            }
            catch (Exception EX)
            {
                DMFUtilities.Trace.WriteError(EX.ToString());
                originalSubject = subject;
            }
            // Trailing spaces are trimmed on every path, which removes the space left behind when
            // a tag is dropped.
            return originalSubject.TrimEnd();
        }
        public string GetNewTagForSubject()
        {
            return this.NewTagId;
        }
        public string GetExistingTagForSubject()
        {
            return this.ExistingTagId;
        }

        /// <summary>
        /// Checks whether location suggestions can be offered: true when no custom tag
        /// prefix is configured, or when the last tag in the subject contains the configured
        /// prefix. Also true when the check fails.
        /// </summary>
        /// <returns>bool</returns>
        public bool CanExecuteGetSuggestedLocations(string trackingServerUrl)
        {
            var CustomTagPrefix = string.Empty;
            var result = false;
            try
            {
                // The prefix comes from the tracking server on each call; the result is only true
                // or false and is never stored.
                ServiceClient.PEFService.RunOnChannel(proxy => { CustomTagPrefix = proxy.GetCustomTagPrefix(trackingServerUrl); });
                if (!string.IsNullOrEmpty(CustomTagPrefix) && this.Subject.LastIndexOf('[') != -1)
                {
                    var idx = this.Subject.LastIndexOf('[');
                    var embeddedPath = this.Subject.Substring(idx);
                    // The text checked runs from the last '[' up to but not including the next
                    // ']', and case is ignored: Subject "Report [ABC-12]" with prefix "abc" checks
                    // "[abc-12" and returns true. A configured prefix with no '[' in Subject
                    // returns false.
                    if (embeddedPath.IndexOf(']') != -1 && embeddedPath.Substring(0, embeddedPath.IndexOf(']'))
                            .ToLower().Contains(CustomTagPrefix.ToLower()))
                    {
                        result = true;
                    }
                }
                else if (string.IsNullOrEmpty(CustomTagPrefix)) //if no custom tagprefix
                {
                    result = true;
                }
            }
            catch (Exception EX)
            {
                // A failed service call or a null Subject lands here, and the method still returns
                // true after writing a warning.
                result = true;
                DMFUtilities.Trace.WriteWarning(EX.ToString());
            }
            return result;
        }
        #endregion Public Methods
    }
}
