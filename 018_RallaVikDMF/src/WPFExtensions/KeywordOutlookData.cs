using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using RallaVik.DMF.Extensibility.PEF;
using System.Reflection;
using RallaVik.DMF.ServiceProxy;
using System.Windows;
using System.Diagnostics;
using System.Collections;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using System.Web;
namespace RallaVik.DMF.WPFExtensions
{
	/// <summary>
	/// Class represents a Predictive Email Filing's model for Outlook.
	/// </summary>
	public class KeywordOutlookData : IOutlookData
	{

		public string Subject { get; set; }

		public string FileName { get; set; }
		public string EntryId { get; set; }

		/// <summary>
		/// Tag Id that should already exist on a SharePoint server.
		/// </summary>
		public string ExistingTagId { get; set; }

		/// <summary>
		/// A new Tag Id that is not yet used.
		/// </summary>
		public string NewTagId { get; set; }

		/// <summary>
		/// Tag XML generated from SetTracking method.
		/// </summary>
		public string TrackingTagXML { get; set; }

		/// <summary>
		/// Friendly name display for SharePoint target.
		/// </summary>
		public string UrlDisplayName { get; set; }

		/// <summary>
		/// URL of the SharePoint target.
		/// </summary>
		public string WebAppUrl { get; set; }

		/// <summary>
		/// Name of the saved library.
		/// </summary>
		public string SavedLibraryName { get; set; }

		/// <summary>
		/// Saved location result from File action.
		/// </summary>
		public string SavedLocation { get; set; }

		/// <summary>
		/// Determines whether filing rule matched.
		/// </summary>
		public bool HasRuleMatch { get; set; }

		/// <summary>
		/// Retain Existing Predictive Email Filing location.
		/// </summary>
		public bool RetainExistingPEFLocation { get; set; }

		/// <summary>
		/// Suggested locations that were retrieved from Predictive Email Filing.
		/// </summary>
		public IDictionary<string, string> SuggestedLocations { get; set; }

		/// <summary>
		/// Determines if the Suggested locations tab should be shown.
		/// </summary>
		public bool ShowSuggestedLocations { get; set; }

		public IEmailProperties EmailProperties { get; set; }

		/// <summary>
		/// Replace existing tag to one that has no learning location.
		/// </summary>
		public bool ReplaceInvalidTagLocation { get; set; }

		/// <summary>
		/// Existing tag is invalid.
		/// </summary>
		public bool IsExistingTagIdInvalid { get; set; }

		/// <summary>
		/// Initialize PEF outlook model
		/// </summary>
		/// <param name="emailProp"></param>
		public KeywordOutlookData(IEmailProperties emailProp)
		{
			// Copies these values once. Later changes to emailProp's subject, entry id or file
			// name are not reflected here. A null emailProp throws NullReferenceException.
			this.EntryId = emailProp.EmailProp_EntryId;
			this.Subject = emailProp.EmailProp_Subject;
			this.FileName = emailProp.EmailProp_FormattedFilename;
			this.EmailProperties = emailProp;
		}

		/// <summary>
		/// Clone object to create duplicate
		/// </summary>
		/// <returns></returns>
		public object Clone()
		{
			// The constructor seeds the clone, then every writable public property is copied over
			// it, so the clone keeps this instance's current Subject, EntryId and FileName. The
			// copy is shallow: EmailProperties and SuggestedLocations stay shared with the
			// original.
			IOutlookData data = new KeywordOutlookData(this.EmailProperties);

			//Set properties for cloning
			foreach (PropertyInfo origProp in this.GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public | BindingFlags.IgnoreCase))
			{
				object origVal = origProp.GetValue(this, null);

				PropertyInfo newProp = data.GetType().GetProperty(origProp.Name, BindingFlags.Instance | BindingFlags.Public | BindingFlags.IgnoreCase);
				if (newProp != null)
				{
					try
					{
						// Read-only properties are skipped, and a failed set is only logged so
						// that the remaining properties are still copied.
						if (newProp.CanWrite)
							newProp.SetValue(data, origVal, null);
					}
					catch
					{
						DMFUtilities.Trace.WriteWarning("Could not write property " + newProp.Name);
					}
				}
			}
			return data;
		}

		/// <summary>
		/// Sets the field conditions of the Outlook data.
		/// </summary>
		public IDictionary<string, string> SetOutlookDataProperties(string fieldCondition)
		{
			// Builds the item array sent for predictive filing. Only the sender or the recipient
			// fields survive, depending on fieldCondition. On any exception the error is logged
			// and the entries added so far are returned, possibly none.
			string condRet = string.Empty, condRetSmtp = string.Empty,
				condReply = string.Empty, condReplySmtp = string.Empty,
				condEntryId = string.Empty, condCc = string.Empty,
				condConversationTopic = string.Empty, condConversationId = string.Empty;
			Dictionary<string, string> pefItemArray = new Dictionary<string, string>();

			try
			{

				condRet = this.EmailProperties.From;
				// Falls back to the OWS_FROM value. Whether a key such as "ows_From" is found
				// depends on the comparer of the Values dictionary.
				if (string.IsNullOrEmpty(condRet))
				{
					if (this.EmailProperties.Values.ContainsKey("OWS_FROM"))
						condRet = this.EmailProperties.Values["OWS_FROM"].ToString();
				}

				condEntryId = EntryId;
				if (this.EmailProperties != null && !string.IsNullOrEmpty(this.EmailProperties.To))
				{
					// Only the first of several ';'-separated recipients is kept. For example,
					// "a@x; b@y" gives "a@x".
					condReply = this.EmailProperties.To.Split(';')[0].Trim();
				}
				else if (this.EmailProperties != null && this.EmailProperties.Values.ContainsKey("OWS_TO"))
				{
					if (!string.IsNullOrEmpty(this.EmailProperties.Values.ContainsKey("OWS_TO").ToString()))
						condReply = this.EmailProperties.Values["OWS_TO"].Split(';')[0].Trim();
				}

				if (this.EmailProperties != null && this.EmailProperties.Values.ContainsKey("OWS_CONVERSATIONID"))
				{
					if (!string.IsNullOrEmpty(this.EmailProperties.Values.ContainsKey("OWS_CONVERSATIONID").ToString()))
						condConversationId = this.EmailProperties.Values["OWS_CONVERSATIONID"];
				}

				if (this.EmailProperties != null && this.EmailProperties.Values.ContainsKey("OWS_CONVERSATIONTOPIC"))
				{
					if (!string.IsNullOrEmpty(this.EmailProperties.Values.ContainsKey("OWS_CONVERSATIONTOPIC").ToString()))
						condConversationTopic = this.EmailProperties.Values["OWS_CONVERSATIONTOPIC"];
				}


				// The indexer runs only when the condition matches. A missing OWS_SMTP_TO or
				// OWS_SMTP_FROM key then throws KeyNotFoundException, which is caught below, and
				// an empty dictionary is returned because nothing has been added yet.
				condReplySmtp = (fieldCondition == PredictiveEmailFilingCondition.To.ToString()) ? this.EmailProperties.Values["OWS_SMTP_TO"] : string.Empty;
				condReply = (fieldCondition == PredictiveEmailFilingCondition.To.ToString()) ? condReply : string.Empty;
				condRetSmtp = (fieldCondition == PredictiveEmailFilingCondition.From.ToString()) ? this.EmailProperties.Values["OWS_SMTP_FROM"] : string.Empty;
				condRet = (fieldCondition == PredictiveEmailFilingCondition.From.ToString()) ? condRet : string.Empty;
				pefItemArray.Add("From", condRet);
				pefItemArray.Add("SmtpFrom", condRetSmtp);
				pefItemArray.Add("To", condReply);
				pefItemArray.Add("SmtpTo", condReplySmtp);
				pefItemArray.Add("EntryId", condEntryId);
				pefItemArray.Add("TagId", string.Empty);
				pefItemArray.Add("Subject", Subject);

				pefItemArray.Add("Condition", fieldCondition);


				if (!string.IsNullOrEmpty(this.GetType().ToString()) && this.GetType().ToString().Contains("."))
				{
					// Keeps only the short type name. For example,
					// "RallaVik.DMF.WPFExtensions.KeywordOutlookData" gives "KeywordOutlookData".
					// A derived type reports its own name.
					pefItemArray.Add("PEFType", this.GetType().ToString().Substring(this.GetType().ToString().LastIndexOf(".") + 1));
				}
				else
				{
					pefItemArray.Add("PEFType", this.GetType().ToString());
				}

				pefItemArray.Add("OverrideTag", "false");


				pefItemArray.Add("ConversationId", condConversationId);
				pefItemArray.Add("ConversationTopic", condConversationTopic);
			}
			catch (Exception ex)
			{
				DMFUtilities.Trace.WriteError("SetOutlookDataProperties - Setting of item array - " + ex.ToString());
			}

			return pefItemArray;
		}

		/// <summary>
		/// Creates the email tag. 
		/// </summary>
		/// <param name="itemsXml">
		/// The items XML.
		/// </param>
		/// <param name="trackingServer">
		/// The tracking server.
		/// </param>
		/// <returns>
		/// Returns the predictive email filing tag.
		/// </returns>
		/// <exception cref="System.Exception">
		/// Thrown if failed to add tracking tag
		/// </exception>
		public string CreateEmailTag(string itemsXml, string trackingServer)
		{
			string retVal = string.Empty;
			try
			{
				// retVal is read as soon as RunOnChannel returns, so the lambda must have run by
				// then.
				ServiceClient.PEFService.RunOnChannel((proxy) =>
				{
					retVal = proxy.CreateEmailTag(trackingServer, itemsXml);
				});

				// Failures come back inside the returned string rather than as a fault. An empty
				// reply, or one that contains "SoapException" or "WebException", counts as
				// failure.
				if (string.IsNullOrEmpty(retVal) || retVal.Contains("SoapException") || retVal.Contains("WebException"))
				{
					retVal = string.Empty;
					throw new Exception("KeywordOutlookData - Failed to add tracking tag");
				}
			}
			catch (Exception ex)
			{
				DMFUtilities.Trace.WriteError(ex.ToString());
				// The error is logged and then thrown on to the caller.
				throw ex;
			}

			return retVal;
		}

		/// <summary>
		/// Replaces the tag. Keyword tags are not part of the file name, so it is returned unchanged.
		/// </summary>
		/// <param name="fileName">
		/// The file name.
		/// </param>
		/// <param name="newMvTag">
		/// The new tag.
		/// </param>
		/// <param name="oldMvTag">
		/// The old tag.
		/// </param>
		/// <param name="hasExistingTag">
		/// The has existing tag.
		/// </param>
		/// <returns>
		/// Returns the file name.
		/// </returns>
		public string ReplaceEmailTag(string fileName, string newMvTag, string oldMvTag, bool hasExistingTag)
		{		
			return fileName;
		}

		/// <summary>
		/// Removes the existing email tag. Keyword tags are not part of the file name, so it is returned unchanged.
		/// </summary>
		/// <param name="fileName">
		/// The file name.
		/// </param>
		/// <param name="mvTag">
		/// The tag.
		/// </param>
		/// <returns>
		/// Returns the file name.
		/// </returns>
		public string RemoveExistingEmailTag(string fileName, string mvTag)
		{
			return fileName;
		}

		/// <summary>
		/// Deletes the email tag.
		/// </summary>
		/// <param name="itemsXml">
		/// The items XML.
		/// </param>
		/// <param name="trackingServer">
		/// The tracking server.
		/// </param>
		/// <exception cref="Exception">
		/// Thrown if unable to delete tracking tag.
		/// </exception>
		public void DeleteEmailTag(string itemsXml, string trackingServer)
		{
			string retVal = string.Empty;
			try
			{
				ServiceClient.PEFService.RunOnChannel((proxy) =>
				{
					retVal = proxy.DeleteEmailTag(trackingServer, itemsXml);
				});

				// Uses the same failure test as CreateEmailTag, but the error is not logged before
				// it is rethrown.
				if (string.IsNullOrEmpty(retVal) || retVal.Contains("SoapException") || retVal.Contains("WebException"))
				{
					retVal = string.Empty;
					throw new Exception("KeywordOutlookData - Failed to delete tracking tag");
				}
			}
			catch (Exception ex)
			{
				throw ex;
			}
		}

		/// <summary>
		/// Restore old email tag with the subject. Keyword tags are not part of the subject, so it is returned unchanged.
		/// </summary>
		/// <param name="subject">
		/// The subject.
		/// </param>
		/// <param name="oldMvTag">
		/// The old tag.
		/// </param>
		/// <param name="newMvTag">
		/// The new tag.
		/// </param>
		/// <returns>
		/// The subject.
		/// </returns>
		public string RestoreOldEmailTag(string subject, string oldMvTag, string newMvTag)
		{
			return subject;
		}

		/// <summary>
		/// Gets the existing tag id for the subject.
		/// </summary>
		/// <returns>
		/// Always an empty string.
		/// </returns>
		public string GetExistingTagForSubject()
		{
			return string.Empty;
		}

		/// <summary>
		/// Gets the new tag.
		/// </summary>
		/// <returns>
		/// Always an empty string.
		/// </returns>
		public string GetNewTagForSubject()
		{
			return string.Empty;
		}

		/// <summary>
		/// Check if option to get suggested locations can be executed.
		/// </summary>
		/// <param name="trackingServerUrl"></param>
		/// <returns></returns>
		public bool CanExecuteGetSuggestedLocations(string trackingServerUrl)
		{
			// The answer defaults to true when no settings come back or when anything throws. It
			// is false only when Subject expressions exist and none of them matches the subject.
			bool canExecuteGetSuggestedLocations = false;
			XElement keywordsEl = null;
			string keyWordPropertyName = KeywordPropertyType.Subject.ToString();
			try
			{
				ServiceClient.PEFService.RunOnChannel((proxy) =>
				{
					keywordsEl = proxy.GetUserDefinedTagSettings(trackingServerUrl);
				});

				if (keywordsEl != null)
				{
					List<string> keywordsList = new List<string>();
					// First() throws InvalidOperationException when no Keyword element has
					// propertyname Subject. bool.Parse throws FormatException for any text other
					// than true or false. Both cases end in the catch block, which returns true.
					var lefttoright = bool.Parse(keywordsEl.Descendants("Keyword").Where(a => a.Attribute("propertyname").Value == KeywordPropertyType.Subject.ToString()).First().Attribute("lefttoright").Value);
					var matchSample = string.Empty;
					foreach (var item in keywordsEl.Descendants("Keyword").Where(a => a.Attribute("propertyname").Value == KeywordPropertyType.Subject.ToString()).First().Descendants("Expression"))
					{
						// Expressions are stored HTML-encoded and must be decoded before use as
						// regex; for example, "&amp;" becomes "&".
						keywordsList.Add(HttpUtility.HtmlDecode(item.Value));
					}

                    // Each expression becomes its own alternation group. For example, "A\d+" and
                    // "REF" give "(A\d+)|(REF)". An invalid expression makes Regex throw
                    // ArgumentException, which is caught and returns true.
                    string getSuggestedLocationPattern = "(" + string.Join(")|(", keywordsList.ToArray()) + ")";
					if (lefttoright)
					{
                        matchSample = Regex.Match(this.Subject, getSuggestedLocationPattern).Value;
					}
					else
					{
                        // RightToLeft finds the last occurrence instead of the first. Only whether
                        // the match is non-empty is used afterwards.
                        matchSample = Regex.Match(this.Subject, getSuggestedLocationPattern, RegexOptions.RightToLeft).Value;
					}

					// A zero-length match counts as no match. So an empty expression list, whose
					// pattern is "()", returns false.
					if (!string.IsNullOrEmpty(matchSample))
					{
						canExecuteGetSuggestedLocations = true;
					}
				}
				else { canExecuteGetSuggestedLocations = true; }
			}
			catch (Exception ex)
			{
                // If settings cannot be read or parsed, suggestions are still offered.
                canExecuteGetSuggestedLocations = true;
                DMFUtilities.Trace.WriteWarning(ex.ToString());
            }

            return canExecuteGetSuggestedLocations;

		}
	}
}
