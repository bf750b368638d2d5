using RallaVik.DMF.DmfCom;
using RallaVik.DMF.Events;
using RallaVik.DMF.Extensibility.PEF;
using Microsoft.Office.Interop.Outlook;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.Remoting.Contexts;
using System.Threading.Tasks;
using System.Windows;

namespace RallaVik.DMF.OutlookShared
{
	// Aabstracts an outbuilt email filing job
	// Used for both automatic email filing as well as data entry and smart rules
	public partial class EmailFilingJob
	{

		#region Filing

		/// <summary>
		/// Files the email unless a check fails. Every early return flags the item as needing
		/// profiling instead. An exception is only traced, never rethrown, and adds no flag.
		/// </summary>
		public async Task FileEmailAsync(EmailWorkflowOutlookItem workflowOutlookItem, string filingTag, DMFUtilities.RulesProvider rulesProvider, bool isIncomingEmail, RallaVik.DMF.ServiceTypes.SerializableSaveLocation saveLocation)
		{
			try
			{
				DMFUtilities.Trace.WriteInformation(string.Format("{0}: Starting to file email (isIncoming: {1}) to: {2}", nameof(FileEmailAsync), isIncomingEmail, saveLocation));

				// bypass any normal filing steps if the OverWriteAttachedDuplicateEmails setting is set to true
				if (IsOverwritingOfDuplicateMessagesEnabled())
				{
					DMFUtilities.Trace.WriteWarning(string.Format("{0}: Email is not being automatically saved to {1} as overwriting of duplicate messages is enabled.", nameof(FileEmailAsync), saveLocation));

					DMFUtilities.RulesProvider.AddProfilingRequiredFlag(typeof(DMFOutlookCore.clsOutlookExplorer), workflowOutlookItem.item.Application, workflowOutlookItem.item, rulesProvider);
					return;
				}

				// With no web app given, the server is found from the authority part of the save
				// path.
				RallaVik.DMF.ServiceTypes.Server serviceWebApp = (string.IsNullOrWhiteSpace(saveLocation.WebApp))
					? DMFUtilities.ServerCollection.Current[DMFUtilities.DMFStringProcessing.GetPathAuthority(saveLocation.Path)]  // Use URI for comparison with known services
					: DMFUtilities.ServerCollection.Current[saveLocation.WebApp];

				var listInfo = GetListInfosFromSavePath(serviceWebApp, saveLocation.Path);	// Get list id, folder guid and possibly folder in one hit...
				var folderMap = listInfo.Item1;
				var listId = listInfo.Item2;
				var folder = listInfo.Item3;

				// The location counts as a folder when the save path does not end with the folder
				// returned for it.
				var isFolder = !saveLocation.Path.EndsWith(folder, StringComparison.OrdinalIgnoreCase);

				var hasFilingPermissions = default(bool?);
				RallaVik.DMF.ServiceProxy.LocalServiceClient.LocalServiceNoCallback.RunOnChannel((channel) =>
				{
					hasFilingPermissions = channel.checkWriteAccess(saveLocation, listId, isFolder);
				});

				// A null result, such as when the channel callback never ran, counts as no
				// permission.
				if (!hasFilingPermissions.GetValueOrDefault())
				{
					DMFUtilities.Trace.WriteError($"{nameof(FileEmailAsync)}: Unable to save email with subject '{workflowOutlookItem.Subject}' and tag '{filingTag}' to '{saveLocation.Path}'. Location does not exist or user does not have permissions to save.");

					DMFUtilities.RulesProvider.AddProfilingRequiredFlag(typeof(DMFOutlookCore.clsOutlookExplorer), workflowOutlookItem.item.Application, workflowOutlookItem.item, rulesProvider);
					return;
				}

				// Check if we should bail due to failing to decrypt an encrypted item
				if (HasFailedToDecryptEncryptedMailItem(workflowOutlookItem.Item))
				{
					DMFUtilities.RulesProvider.AddProfilingRequiredFlag(typeof(DMFOutlookCore.clsOutlookExplorer), workflowOutlookItem.item.Application, workflowOutlookItem.item, rulesProvider);
					DMFUtilities.Trace.WriteError($"{nameof(FileEmailAsync)}: Encrypted email with subject '{workflowOutlookItem.Subject}' cannot be decrypted. Aborting automatic email save operation.");
					return;
				}

				// Get the email filing preferences from the standard save service
				LorneLor.CommonFunctions.getSettings().InitialiseStandardSaveOptions();

				// Get current user name for file properties
				string userName = _addIn.Application.ActiveExplorer().Session.CurrentUser.Name;

				// Tags are gathered from the whole conversation topic, not only the current email.
				var filingTags = await EmailFilingUtilities.FindFilingTagsInConversationTopicAsync(workflowOutlookItem, filingTag, rulesProvider, isIncomingEmail);
				IEmailProperties designTimeEmailProperties = DMFOutlookCore.Utils.GetEmailProperties(
					workflowOutlookItem.Item,
					userName,
					filingTags);

				EmailFilingUtilities.AddMvTrackingTagToEmailProperties(rulesProvider, filingTag, designTimeEmailProperties);

				List<IEmailProperties> designTimeEmailPropertyList = new List<IEmailProperties>() { designTimeEmailProperties };
				var outlookItems = this._addIn.GetOutlookItems();

				// We must arbitrarily modify designTimeEmailPropertyList[0] so that it conforms to DMFCOMUtils.SetEmailPropertiesForEachOutlookItem's expectations
				this.SetEmailProperties(outlookItems, designTimeEmailPropertyList);
				// Only the first entry is used from here on. It is marked as a rule match so later
				// processing treats it as filed by a rule.
				outlookItems.ItemData[0].HasRuleMatch = true;
				var emailProperties = outlookItems.ItemData[0];

				this.SetSmtpFromEmailProperty(emailProperties);

				string formattedFileNameProperty = string.Empty;
				// The filename comes back without a fixed extension. The .eml or .msg ending is
				// chosen by the SaveEmailsAsEml setting below.
				string filenameBuiltFromProperties = DMFOutlookCore.Utils.GetClsOutlook().GetFormattedFilename(workflowOutlookItem.Item, false, ref formattedFileNameProperty);

				const string emlExtension = ".eml";
				const string msgExtension = ".msg";
				string fileExtensionForEmail = DMFUtilities.DMFSettings.Current.SaveEmailsAsEml.Value ? emlExtension : msgExtension;

				// Dots are trimmed from both ends before the extension is added, so "Report."
				// becomes "Report.msg" rather than "Report..msg".
				filenameBuiltFromProperties = filenameBuiltFromProperties.Trim('.') + fileExtensionForEmail;

				DMFUtilities.Trace.WriteInformation($"{nameof(FileEmailAsync)}: Filing email with file name '{filenameBuiltFromProperties}' to {saveLocation}. RulesProvider: {rulesProvider}");

				// *sigh* Haven't yet had the time to fix the onward path of SaveLocation - it contains both File Name and Path, hence overriding what we want to save to
				var list = new DMFOutlookCore.EmailListFileUploader(saveLocation.Path, folderMap, folderMap, serviceWebApp)
				{
					// Here we configure a ListFileUploader similiarly to do interactive filing:
					IsInteractive = false,
					UsedFilingRule = rulesProvider,
					OverrideSuccessfulSaveNotification = true	// Just stop the freak'n toasts!
				};

				string conditionProperty;
				DMFOutlookCore.EmailRulesOptions ruleOptions;
				// The email's direction picks both the field condition and the rule options passed
				// to the save.
				if (isIncomingEmail)
				{
					conditionProperty = outlookItems.IncomingFieldCondition;
					ruleOptions = DMFOutlookCore.EmailRulesOptions.Inbox;
				}
				else
				{
					conditionProperty = outlookItems.OutgoingFieldCondition;
					ruleOptions = DMFOutlookCore.EmailRulesOptions.Outbox;
				}

				var rulePropertiesDictionary = CreateRulePropertiesDictionary(workflowOutlookItem);

				await this.ProcessEmailPropertiesAsync(workflowOutlookItem.Item, outlookItems, list, conditionProperty, false, true);

				// The uploader needs the processed items before the save.
				list.args = outlookItems;

				// This check must follow ProcessEmailPropertiesAsync, because it reads the
				// outlookItems that call fills in.
				if (IsEmailBeingScanned(outlookItems))
				{
					DMFUtilities.RulesProvider.AddProfilingRequiredFlag(typeof(DMFOutlookCore.clsOutlookExplorer), workflowOutlookItem.item.Application, workflowOutlookItem.item, rulesProvider);
					DMFUtilities.Trace.WriteWarning($"{nameof(FileEmailAsync)}: Email with subject '{workflowOutlookItem.Subject}' appears to be being scanned. Skipping auto-saving with rules provider '{rulesProvider}'.");
					return;
				}

				await this.SaveEmailAsync(workflowOutlookItem.Item, list, ruleOptions, true, false, rulePropertiesDictionary);

				DMFUtilities.Trace.WriteInformation($"{nameof(FileEmailAsync)} finished. Save location: '{saveLocation}'");
			}
			catch (System.Exception ex)
			{
				DMFUtilities.Trace.WriteError($"{nameof(FileEmailAsync)}: {saveLocation}, rules provider: {rulesProvider}, exception: {ex}");
			}
		}

		#endregion Filing

	}
}
