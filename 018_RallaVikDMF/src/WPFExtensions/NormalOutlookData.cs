using System;
using System.Collections.Generic;
using System.Reflection;
using RallaVik.DMF.Extensibility.PEF;

namespace RallaVik.DMF.WPFExtensions
{
	/// <summary>
	/// Class represents a Predictive Email Filing's model for Outlook.
	/// </summary>
	public class NormalOutlookData : IOutlookData
	{
		/// <summary>
		/// Outlook data Entry Id
		/// </summary>
		public string EntryId
		{
			get;
			set;
		}
        /// <summary>
		/// The subject of the email.
		/// </summary>
		public string Subject
		{
			get;
			set;
		}

		/// <summary>
		/// File name w/o extension.
		/// </summary>
		public string FileName
		{
			get;
			set;
		}

		/// <summary>
		/// Email properties
		/// </summary>
		public IEmailProperties EmailProperties
		{
			get;
			set;
		}

		/// <summary>
		/// Tag Id that should already exist on a SharePoint server.
		/// </summary>
		public string ExistingTagId
		{
			get;
			set;
		}

		/// <summary>
		/// A new Tag Id that is not yet used.
		/// </summary>
		public string NewTagId
		{
			get;
			set;
		}

		/// <summary>
		/// Tag XML generated from SetTracking method.
		/// </summary>
		public string TrackingTagXML
		{
			get;
			set;
		}

		/// <summary>
		/// Name of the saved library.
		/// </summary>
		public string SavedLibraryName
		{
			get;
			set;
		}

		/// <summary>
		/// Saved location result from File action.
		/// </summary>
		public string SavedLocation
		{
			get;
			set;
		}

		/// <summary>
		/// Friendly name display for SharePoint target.
		/// </summary>
		public string UrlDisplayName
		{
			get;
			set;
		}

		/// <summary>
		/// URL of the SharePoint target.
		/// </summary>
		public string WebAppUrl
		{
			get;
			set;
		}

		/// <summary>
		/// Determines whether filing rule matched.
		/// </summary>
		public bool HasRuleMatch
		{
			get;
			set;
		}



		/// <summary>
		/// Retain Existing Predictive Email Filing location.
		/// </summary>
		public bool RetainExistingPEFLocation
		{
			get;
			set;
		}

		/// <summary>
		/// End-user License has been add to SharePoint server.
		/// </summary>
		public bool HasLicence
		{
			get;
			set;
		}

		/// <summary>
		/// License status of SharePoint server (Trial, Active, Expired, etc.).
		/// </summary>
		public string LicenceStatus
		{
			get;
			set;
		}

		/// <summary>
		/// License Expiry Date of Sharepoint server
		/// </summary>
		public DateTime LicenceExpiryDate
		{
			// This is DateTime.MinValue until it is set.
			get;
			set;
		}

		/// <summary>
		/// Suggested locations that were retrieved from Predictive Email Filing.
		/// </summary>
		public IDictionary<string, string> SuggestedLocations
		{
			get;
			set;
		}

		/// <summary>
		/// Determines if the Suggested locations tab should be shown.
		/// </summary>
		public bool ShowSuggestedLocations
		{
			get;
			set;
		}

		public NormalOutlookData(IEmailProperties emailProp)
		{
			// These are snapshot copies. A null emailProp throws NullReferenceException.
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
			// Shallow copy: EmailProperties and SuggestedLocations stay shared with the original.
			// Every step is guarded, so a failing getter or setter only logs a warning and the
			// other properties are still copied.
			IOutlookData data = new NormalOutlookData(this.EmailProperties);

			//Set properties for cloning
			foreach (PropertyInfo origProp in this.GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public | BindingFlags.IgnoreCase))
			{
                try
                {
                    // This read is inside the outer try, so a getter that throws skips only this
                    // property.
                    object origVal = origProp.GetValue(this, null);

                    PropertyInfo newProp = data.GetType().GetProperty(origProp.Name, BindingFlags.Instance | BindingFlags.Public | BindingFlags.IgnoreCase);
                    if (newProp != null)
                    {
                        try
                        {
                            // Read-only properties are skipped.
                            if (newProp.CanWrite)
                                newProp.SetValue(data, origVal, null);
                        }
                        catch
                        {
                            DMFUtilities.Trace.WriteWarning("Could not write property " + newProp.Name);
                        }
                    }
                }
                catch (Exception ex)
                {
                    if (ex.InnerException is NotImplementedException) DMFUtilities.Trace.WriteWarning("Could not write property " + origProp.Name);
                    else DMFUtilities.Trace.WriteWarning("Property not implemented " + origProp.Name);
                }

			}
			return data;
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
			// This type never offers suggested locations and makes no service call.
			return false;
		}

		public IDictionary<string, string> SetOutlookDataProperties(string fieldCondition)
		{
			throw new NotImplementedException();
		}

		public string CreateEmailTag(string itemsXml, string trackingServer)
		{
			throw new NotImplementedException();
		}

		public string ReplaceEmailTag(string fileName, string newMvTag, string oldMvTag, bool hasExistingTag)
		{
			throw new NotImplementedException();
		}

		public string RemoveExistingEmailTag(string fileName, string mvTag)
		{
			throw new NotImplementedException();
		}

		public void DeleteEmailTag(string mvTag, string trackingServer)
		{
			throw new NotImplementedException();
		}

		public string RestoreOldEmailTag(string subject, string oldMvTag, string newMvTag)
		{
			throw new NotImplementedException();
		}


		/// <summary>
		/// Replace existing tag to one that has no learning location.
		/// </summary>
		public bool ReplaceInvalidTagLocation { get; set; }

		/// <summary>
		/// Existing tag is invalid.
		/// </summary>
		public bool IsExistingTagIdInvalid { get; set; }
	}
}
