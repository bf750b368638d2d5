using RallaVik.DMF.WPFExtensions.CEF;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Documents;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.Extensibility.PEF;
using RallaVik.DMF.Outlook.Rules;
using RallaVik.DMF.Outlook.Rules.Model;
using RallaVik.DMF.Outlook.Rules.Utility;
using RallaVik.DMF.WPFExtensions.Models;
using MatchedRule = RallaVik.DMF.Extensibility.Outlook.IMatchedRule;

namespace RallaVik.DMF.OutlookShared
{
    using Outlook = Microsoft.Office.Interop.Outlook;
    /// <summary>
    /// Applies the corporate email filing (CEF) rules to Outlook items: it inserts or replaces
    /// tracking tags in subjects, keeps the most recently used tag list, and resolves save
    /// locations for matched rules.
    /// </summary>
    public static class EmailFilingUtilities
	{
		/// <summary>
		/// Checks if the CEF setting is enabled and the corporate rules file path is available
		/// </summary>
		/// <returns></returns>
		public static bool IsCorporateEmailFilingEnabled()
		{
			// Both the enable switch and a non-empty rules path are required.
			return DMFUtilities.DMFSettings.Current.EnableCorporateFilingRules.Value && !string.IsNullOrEmpty(DMFUtilities.DMFSettings.Current.CorporateRulesFilePath.Value);
		}

		/// <summary>
		/// Inserts the corporate filing tag depending on the CEF setting.
		/// If CEF rules corresponding with the tag are defined to be outgoing as well, the settings for another CEF tag to be inserted when sending an email item and another tag to be handled
		/// by the CefOutlookClient-session depending on waiting for the corresponding email item to be sent are considered
		/// </summary>
		/// <param name="outlookItem"></param>
		/// <param name="targetLocation"></param>
		/// <param name="corporateFilingTag"></param>
		/// <param name="isOutgoingRuleMatch"></param>
		/// <returns></returns>
		public static bool TryInsertingCorporateFilingTagIntoEmail(OutlookItem outlookItem, TreeItemVM targetLocation, out string corporateFilingTag, out bool isOutgoingRuleMatch)
		{
			return TryInsertingCorporateFilingTagInternal(outlookItem.item, targetLocation, out corporateFilingTag, out isOutgoingRuleMatch);
		}

		public static string InsertCorporateFilingTag(Outlook.MailItem mailItem, TreeItemVM targetLocation)
		{
			// When CEF is disabled, an empty string is returned and the mail item is not touched.
			if (!IsCorporateEmailFilingEnabled()) return string.Empty;

			TryInsertingCorporateFilingTagInternal(mailItem, targetLocation, out var corporateFilingTag, out _);
			return corporateFilingTag ?? string.Empty;
		}

		public static IWorkflowRules GetCorporateFilingRules()
		{
			// Returns null when no rules path is configured or the service returns no rules text.
			var corporateRules = string.Empty;
			var rulesPath = DMFUtilities.DMFSettings.Current.CorporateRulesFilePath.Value;
			if (string.IsNullOrEmpty(rulesPath)) return null;
			LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => { corporateRules = proxy.GetCorporateRules(rulesPath); });
			if (string.IsNullOrEmpty(corporateRules)) return null;

			var mailRules = new CorporateWorkflowRules();
			var corporateWorkflowRules = mailRules.DeserializeWorkflowRules(corporateRules);
			return corporateWorkflowRules;
		}

		/// <summary>
		/// Inserts a common system tag to all selected emails, depending on the CEF setting.
		/// Replaces an existing tag if there are any.
		/// </summary>
		/// <param name="mailObjects">List of selected email-items</param>
		/// <param name="filingTag">The filing tag to be inserted.</param>
		public static void InsertSelectedTagIntoEmailsFromListOfMostRecentlyUsedTags(List<object> mailObjects, CorporateFilingTag filingTag)
		{
			var corporateFilingRules = GetCorporateFilingRules();
			foreach (var workflowOutlookItem in mailObjects.Select(mailObject => new WorkflowOutlookItem(mailObject)))
				InsertFilingTagIntoEmailSubject(corporateFilingRules, workflowOutlookItem, filingTag.Tag, filingTag.Name);
		}

		/// <summary>
		/// Inserts a common system tag into a given email item's subject.
		/// Replaces an existing tag if there are any.
		/// </summary>
		/// <param name="mailRules">Object with available mail rules that can check existing tags.</param>
		/// <param name="mailItem">The email-item to be tagged.</param>
		/// <param name="filingTag">The filing tag to be inserted.</param>
		/// <param name="tagName">The name information of the selected corresponding rule.</param>
		public static void InsertFilingTagIntoEmailSubject(IWorkflowRules mailRules, WorkflowOutlookItem mailItem, string filingTag, string tagName)
		{
			// The item is saved before the rules read it, so they see its current state.
			mailItem.Save();
			IList<MatchedRule> existingTags = new List<MatchedRule>();
			if (mailRules != null)
				existingTags = CheckForExistingFilingTags(mailRules, mailItem);
			// Existing tags are handled only when there is at least one match and none of them is
			// null. Otherwise the tag is simply appended.
			if (existingTags.Any() && existingTags.All(rule => rule != null))
			{
				HandleExistingFilingTags(mailItem, existingTags, filingTag, tagName);
				return;
			}

			DMFUtilities.Trace.WriteInformation("Inserting email filing tag '" + filingTag + "' into email with subject: " + mailItem.Subject);
			// Appends the tag after a single space, without checking for duplicates.
			mailItem.Subject = mailItem.Subject + " " + filingTag;
			UpdateMostRecentlyUsedList(filingTag, tagName);
		}

		/// <summary>
		/// Gets the name-Information from a given SP-location based on an email filing rule.
		/// </summary>
		/// <param name="selectedItem">the selected SP-location from the SP-Tree to be scanned.</param>
		/// <param name="correspondingMatchedRule">The email filing rule with the savepath to be scanned.</param>
		/// <returns></returns>
		public static string GetNameInformationForTag(TreeItemVM selectedItem, IWorkflowRule correspondingMatchedRule)
		{
			// Rules whose save path comes from a property produce no name information.
			if(correspondingMatchedRule is CorporateWorkflowRule corporateRule && corporateRule.SavePathProperty != null)
				return string.Empty;

			// The web application part is removed first, so only the site-relative segments are
			// walked.
			var savePathList = PathUtility.GetSavePathSegments(correspondingMatchedRule.SavePath.Replace(correspondingMatchedRule.SaveWebAppPath, ""), new[] { "/" });
			var filingTagName = string.Empty;
			var currentItem = selectedItem;
			// Walks the save path segments from last to first while climbing the tree from the
			// selected item. Each segment containing "<" adds the name of the tree node at that
			// level. For example, the path "/sites/<Client>/<Project>" with "Project X" selected
			// under "Client A" gives "Client A | Project X".
			for (var i = savePathList.Length; i >= 1; i--)
			{
				if (savePathList[i - 1].Contains("<"))
				{
					var separator = string.IsNullOrEmpty(filingTagName) ? string.Empty : " | ";
					filingTagName = currentItem.Name + separator + filingTagName;
				}
				// Stops early at the tree root, so a path with more segments than tree levels uses
				// only the levels that exist.
				if (currentItem?.Parent != null) currentItem = currentItem.Parent;
				else break;
			}

			return filingTagName;
		}

		/// <summary>
		/// Gets the link info and the corresponding filing tag from an email.
		/// </summary>
		/// <param name="mailItem">An email item.</param>
		/// <returns>Returns list of email filing tags and their link info.</returns>
		public static async Task<IList<EmailFilingTag>> GetEmailFilingTagsFromMailItemAsync(WorkflowOutlookItem mailItem)
		{
			var addedDuplicates = new List<EmailFilingTag>();
			var corporateEmailFilingRules = GetCorporateFilingRules();
			if (corporateEmailFilingRules == null)
			{
				addedDuplicates.Add(new EmailFilingTag(string.Empty, Application.Current.Resources["_DMF_NoCorporateEmailFilingTagFound"].ToString(), string.Empty));
				return addedDuplicates;
			}
			var filingrule = ((CorporateWorkflowRules)corporateEmailFilingRules).GetWorkflowRulesetContainingSubjectExpression();
			var filingTags = corporateEmailFilingRules.GetMatchedRuleLocations(filingrule, mailItem, RuleScope.Both, DMFUtilities.DMFSettings.Current.StopCorporateRuleEvaluationAfterFirstMatch.Value);
			foreach (var matchedRule in filingTags)
				if (matchedRule != null && !string.IsNullOrEmpty(matchedRule.SavePath))
				{
					string path;
					if (matchedRule.SavePath.Equals(matchedRule.UrlToSearch))
						path = matchedRule.SavePath;
					else
						path = await GetMatchedUrlFromRegexRuleAsync(matchedRule);

					if (!string.IsNullOrEmpty(path))
					{
						var cefClientTagName = GetNameInformationFromListOfMostRecentlyUsedTags(matchedRule.TrackingTag);
						addedDuplicates.Add(new EmailFilingTag(path, matchedRule.TrackingTag, cefClientTagName));
					}
					else
					{
						// A matched rule whose location cannot be resolved still gets an entry,
						// labelled "location not found", so that its tag stays visible.
						addedDuplicates.Add(new EmailFilingTag( Application.Current.Resources["_DMF_LocationNotFound"].ToString(), matchedRule.TrackingTag ?? "", string.Empty));
					}
				}

			if (addedDuplicates.Any())
			{
				// Tags are sorted by where they appear in the subject. A tag that is not found
				// gets index -1 and sorts first.
				addedDuplicates = addedDuplicates.OrderBy(emailFilingTag =>
					mailItem.Subject.IndexOf(emailFilingTag.Tag, StringComparison.Ordinal)).ToList();
				return addedDuplicates;
			}

			// When nothing matches, a single placeholder entry is returned that carries the "no
			// tag found" message in the tag field and has an empty path. Callers never receive an
			// empty list.
			addedDuplicates.Add(new EmailFilingTag(string.Empty, Application.Current.Resources["_DMF_NoCorporateEmailFilingTagFound"].ToString(), string.Empty));
			return addedDuplicates;
		}

		public static void AddMvTrackingTagToEmailProperties(DMFUtilities.RulesProvider rulesProvider, string filingTag, IEmailProperties emailProperties)
		{
			// Only the corporate provider with a non-empty tag sets the property. An existing
			// value is overwritten.
			if (rulesProvider != DMFUtilities.RulesProvider.Corporate || string.IsNullOrEmpty(filingTag)) return;

			if (emailProperties.Values.ContainsKey("ows_mvTrackingTag"))
			{
				emailProperties.Values["ows_mvTrackingTag"] = filingTag;
			}
			else
			{
				emailProperties.Values.Add("ows_mvTrackingTag", filingTag);
			}
		}

		/// <summary>
		/// Fetches a list of email filing tags that are searched for within the mail item's subject.
		/// Depending on the direction, the mail item's conversation topic will be checked for those tags.
		/// If a tag is found, it will be replaced by the given filing tag.
		/// </summary>
		/// <param name="workflowOutlookItem">The outlook mail item in which the conversation topic needs to be replaced.</param>
		/// <param name="filingTag">The filing tag to replace with the ones that are already present in the conversation topic.</param>
		/// <param name="rulesProvider">The rules provider. If it is not <see cref="Utilities.RulesProvider.Corporate"/> we leave.</param>
		/// <param name="isIncomingEmail">Flag whether the direction is incoming or outgoing.</param>
		/// <returns>An enumeration of found filing tags.</returns>
		public static async Task<IList<string>> FindFilingTagsInConversationTopicAsync(WorkflowOutlookItem workflowOutlookItem, string filingTag, DMFUtilities.RulesProvider rulesProvider, bool isIncomingEmail)
		{
			IList<string> result = new List<string>();
			// Non-corporate providers get an empty list.
			if (rulesProvider != DMFUtilities.RulesProvider.Corporate) return result;

			var resultTag = filingTag;
			string conversationTopic = workflowOutlookItem.Item.ConversationTopic;
			// If the current tag is already in the topic, only that tag is returned and no rules
			// are evaluated.
			if (conversationTopic.Contains(filingTag))
			{
				result.Add(resultTag);
				return result;
			}

			string subject = workflowOutlookItem.Item.Subject;
			try
			{
				DMFUtilities.Trace.WriteInformation($"Conversation topic ('{conversationTopic}') does not contain current filing tag('{filingTag}'). Trying to find outdated filing tag in conversation topic.");
				// The rules only evaluate the subject, so the conversation topic is put into the
				// subject for the time of the match. The finally block always restores the
				// original subject, even when matching throws.
				workflowOutlookItem.Item.Subject = conversationTopic;

				var matches = await MatchCorporateEmailFilingRulesAsync(workflowOutlookItem, isIncomingEmail ? RuleScope.Incoming : RuleScope.Outgoing);
				// Each match with a non-empty tracking tag adds one entry, so the result can hold
				// several outdated tags.
				foreach (var (matchedRule, _) in matches)
				{
					if (string.IsNullOrEmpty(matchedRule?.TrackingTag)) continue;

					resultTag = matchedRule.TrackingTag;
					DMFUtilities.Trace.WriteInformation($"Found filing tag to remove from conversation topic: '{resultTag}' for the rule '{matchedRule.RuleName}'.");
					result.Add(resultTag);
				}
			}
			finally
			{
				workflowOutlookItem.Item.Subject = subject;
			}

			return result;
		}

		internal static async Task<IList<(MatchedRule, RuleSaveLocation)>> MatchCorporateEmailFilingRulesAsync(WorkflowOutlookItem workflowOutlookItem, RuleScope ruleScope)
		{
			DMFUtilities.Trace.WriteInformation($"Starting to find match with rule scope: '{ruleScope}' for outlook item with subject: '{workflowOutlookItem.Subject}'");

			var ruleLocations = new List<(MatchedRule, RuleSaveLocation)>();
			// Nothing is matched without a valid CEF license and a non-empty rules file. An empty
			// list is returned in that case.
			if (TryGetCorporateRulesAndCheckLicense(out var rules))
			{
				var workflowRules = new CorporateWorkflowRules();
				var matchedRules = MatchRules(workflowRules, rules, ruleScope, workflowOutlookItem);
				foreach (var matchedRule in matchedRules)
				{
					if (matchedRule == null) continue;

					if (string.IsNullOrEmpty(matchedRule.SavePath))
					{
						DMFUtilities.Trace.WriteInformation($"Empty SavePath. No corporate rule match found for rule '{matchedRule.RuleName}' and rule scope: '{ruleScope}'.");

						continue;
					}

					// When the save path equals the URL to search, the rule has no regex, and its
					// path is used directly without asking the service.
					if (matchedRule.SavePath.Equals(matchedRule.UrlToSearch))
					{
						var ruleLocation = new RuleSaveLocation { Path = matchedRule.SavePath, WebApp = matchedRule.SaveWebAppPath };
						DMFUtilities.Trace.WriteInformation($"Corporate rule match found for rule without regex. Rule name: '{matchedRule.RuleName}'. Save location: '{ruleLocation}'");

						ruleLocations.Add((matchedRule, ruleLocation));
						continue;
					}

					var matchedUrl = await GetMatchedUrlFromRegexRuleAsync(matchedRule);
					// An empty URL is only logged. The match is still added with an empty path.
					if (string.IsNullOrEmpty(matchedUrl)) DMFUtilities.Trace.WriteInformation($"No matching URL found for Rule {matchedRule.RuleName}");
					var ruleSaveLocation = new RuleSaveLocation { Path = matchedUrl, WebApp = matchedRule.SaveWebAppPath };
					DMFUtilities.Trace.WriteInformation($"Corporate rule match found for rule with regex. Rule name: '{matchedRule.RuleName}'. Save location: '{ruleSaveLocation}'");

					ruleLocations.Add((matchedRule, ruleSaveLocation));
				}
			}

			return ruleLocations;
		}

		internal static IList<MatchedRule> MatchRules(IWorkflowRules workflowRules, string rules, RuleScope scope, IMailItem mi)
		{
			DMFUtilities.Trace.WriteInformation($"{nameof(MatchRules)}: RuleScope: {scope}, rules: {rules}, mailItem subject: {mi.Subject}");

			var sr = workflowRules.DeserializeWorkflowRules(rules);
			// Rules with an empty scope or "Both" apply to every direction, in addition to those
			// whose scope matches exactly.
			var workflowRulesForScope = sr.Rules.Where(r => r.Scope == scope.ToString() || string.IsNullOrEmpty(r.Scope) || r.Scope == "Both").ToList();
			// remove leading and trailing spaces in keywords to make sure that it matches the message being scanned.
			foreach (var workflowRuleExpression in workflowRulesForScope.SelectMany(rule => rule.Expressions))
			{
				// Keywords are trimmed in place on the deserialized rules before the ruleset is
				// built.
				if (workflowRuleExpression.Keywords != null) workflowRuleExpression.Keywords = workflowRuleExpression.Keywords.Trim();
			}

			sr.Rules = workflowRulesForScope;
			var rs = sr.GetWorkflowRuleset();
			DMFUtilities.Trace.WriteInformation("MatchRules: Retrieved rule set: " + rs.Name);
			// With stop-after-first enabled, the single-match call is used. Its result is wrapped
			// in a list that may contain a null entry, which is why callers check for null.
			var matchedRuleLocations = !DMFUtilities.DMFSettings.Current.StopCorporateRuleEvaluationAfterFirstMatch.Value
				? sr.GetMatchedRuleLocations(rs, mi, scope, DMFUtilities.DMFSettings.Current.StopCorporateRuleEvaluationAfterFirstMatch.Value)
				: new List<MatchedRule> { sr.GetMatchedRuleLocation(rs, mi, scope) };

			DMFUtilities.Trace.WriteInformation(
				$"{nameof(MatchRules)} completed. Stop corporate rule evaluation after first match: '{DMFUtilities.DMFSettings.Current.StopCorporateRuleEvaluationAfterFirstMatch.Value}'. Number of matched rules: '{matchedRuleLocations.Count}'. Mail item subject: {mi.Subject}");
			foreach (var matchedRuleLocation in matchedRuleLocations)
			{
				DMFUtilities.Trace.WriteInformation($"rule name: '{matchedRuleLocation?.RuleName}', save path: '{matchedRuleLocation?.SavePath}', URL to search: '{matchedRuleLocation?.UrlToSearch}'");
			}

			return matchedRuleLocations;
		}

		private static Task<string> GetMatchedUrlFromRegexRuleAsync(MatchedRule matchedRule)
		{
			// The service call runs on a pool thread so the caller is not blocked. Any exception
			// is logged and turned into an empty path.
			return Task.Run(() =>
			{
				try
				{
					string path = string.Empty;
					// [CEF] Parse the RegEx and decide where to save the email.
					LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => { path = proxy.GetMatchedUrlFromRegexRule(matchedRule); });

					return path ?? string.Empty;
				}
				catch (Exception e)
				{
					DMFUtilities.Trace.WriteError(e);
					return string.Empty;
				}
			});
		}

		private static IList<MatchedRule> CheckForExistingFilingTags(IWorkflowRules mailRules, IMailItem mailItem)
		{
			var workflowRuleset = ((CorporateWorkflowRules)mailRules).GetWorkflowRulesetContainingSubjectExpression();
			return mailRules.GetMatchedRuleLocations(workflowRuleset, mailItem, RuleScope.Both, DMFUtilities.DMFSettings.Current.StopCorporateRuleEvaluationAfterFirstMatch.Value);
		}

		private static void HandleExistingFilingTags(OutlookItem mailItem, ICollection<MatchedRule> matchedRules, string newFilingTag, string tagName)
		{
			// if there are any existing tags, we display a dialog so the user can select which tags to replace.
			DMFUtilities.Trace.WriteInformation($"Existing corporate filing tag(s) detected. Corresponding rule(s): {string.Join(", ", matchedRules)}");
			var areAllTagsSelected = DMFUtilities.DMFSettings.Current.SelectAllTagsInTheConfirmExistingFilingTagsDialog.Value;
			// Nothing changes when the new tag is already one of the matched tags and already
			// appears in the subject. The dialog is not shown and the recent list is not updated.
			if (matchedRules.Any(x => x.TrackingTag.Equals(newFilingTag, StringComparison.Ordinal)) &&
				mailItem.Subject.Contains(newFilingTag)) return;

			// The dialog lists every matched rule. Whether its entries start out selected comes
			// from the user setting. If the dialog is cancelled, the subject is left as it was.
			if (!TryGetAllTagsToReplace(matchedRules.Select(matchedRule => new EmailFilingTag(matchedRule.SavePath, matchedRule.TrackingTag, GetNameInformationFromListOfMostRecentlyUsedTags(matchedRule.TrackingTag) ) { IsSelected = areAllTagsSelected }).ToList(), out var tagsToBeReplaced)) return;

			foreach (var emailFilingTag in tagsToBeReplaced)
			{
				// string.Replace removes every occurrence of the tag, not just the first. The item
				// is saved after each removal.
				mailItem.Subject = mailItem.Subject.Replace(emailFilingTag.Tag, string.Empty);
				mailItem.Save();
			}

			// To avoid white space being added to the subject, we must reset the Subject before setting it.
			var subject = mailItem.Subject.TrimEnd();
			// Callers rely on the tag always ending up last in the subject, separated from the
			// remaining text by exactly one space.
			mailItem.Subject = string.Empty;
			mailItem.Subject = subject + " " + newFilingTag;
			mailItem.Save();
			DMFUtilities.Trace.WriteInformation($"Updated subject to: '{mailItem.Subject}'. New filing tag '{newFilingTag}' with tag name: '{tagName}'");
			UpdateMostRecentlyUsedList(newFilingTag, tagName);
		}

		private static bool TryGetAllTagsToReplace(IEnumerable<EmailFilingTag> existingTags, out List<EmailFilingTag> tagsToBeReplaced)
		{
			tagsToBeReplaced = new List<EmailFilingTag>();
			var dialog = new ReplaceFilingTagsDialog(existingTags) { WindowStartupLocation = WindowStartupLocation.CenterOwner };
			dialog.ShowDialog();
			if (dialog.Result != System.Windows.Forms.DialogResult.OK)
				return false;

			tagsToBeReplaced = dialog.TagsToReplace;
			return true;
		}

		private static void UpdateMostRecentlyUsedList(string filingTag, string tagName)
		{
			if (string.IsNullOrEmpty(filingTag)) return;

			DMFUtilities.Trace.WriteInformation($"Updating most recently used tag list with tag: {filingTag}");

			var corporateTagsList = DMFUtilities.DMFSettings.Current.RecentTags.Value;

			var existingTag = corporateTagsList.FirstOrDefault(x => x.Tag == filingTag);
			if (existingTag != null)
			{
				// A tag that is already first is neither moved nor renamed, but the options are
				// still saved below. A tag further down is moved to the front and takes the new
				// name.
				if (corporateTagsList.IndexOf(existingTag) > 0)
				{
					corporateTagsList.Remove(existingTag);
					existingTag.Name = tagName;
					corporateTagsList.Insert(0, existingTag);
				}
			}
			else
			{
				var corporateTag = new CorporateFilingTag { Tag = filingTag, Name = tagName };
				corporateTagsList.Insert(0, corporateTag);
				// A new tag goes in at the front, so removing index 10 drops the oldest entry and
				// the list keeps at most ten tags. For example, with ten tags stored, an eleventh
				// pushes the former tenth to index 10 and that entry is removed.
				if (corporateTagsList.Count > 10)
					corporateTagsList.RemoveAt(10);
			}

			// The whole settings object is persisted, not only the recent tag list.
			ServiceClient.RegistryServiceNoCallBack.RunOnChannel(proxy =>
			{
				proxy.SaveUserOptions(DMFUtilities.DMFSettings.Current);
			});
		}

		private static string GetNameInformationFromListOfMostRecentlyUsedTags(string corporateFilingTag)
		{
			var filingTagName = DMFUtilities.DMFSettings.Current.RecentTags.Value.FirstOrDefault(x => x.Tag == corporateFilingTag )?.Name;
			// Returns an empty string, never null, when the tag is not in the recent list or has
			// no name.
			if (string.IsNullOrEmpty(filingTagName)) return string.Empty;
            return filingTagName;
		}

		private static bool TryGetCorporateRulesAndCheckLicense(out string corporateRules)
		{
			corporateRules = string.Empty;
			var hasValidCefLicense = false;
			LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
			{
				hasValidCefLicense = proxy.DoesValidCorporateEmailFilingLicenseExist();
			});
			// The license is checked before the rules file is fetched, so an unlicensed client
			// never requests the rules.
			if (!hasValidCefLicense)
			{
				DMFUtilities.Trace.WriteError($"{nameof(TryGetCorporateRulesAndCheckLicense)}: Corporate rules path is defined but no valid CEF license could be found.");
				return false;
			}

			var rules = string.Empty;
			LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
			{
				rules = proxy.GetCorporateRules(DMFUtilities.DMFSettings.Current.CorporateRulesFilePath.Value);
			});
			corporateRules = rules;
			if (string.IsNullOrEmpty(corporateRules))
			{
				DMFUtilities.Trace.WriteError($"{nameof(TryGetCorporateRulesAndCheckLicense)}: Corporate rules path is defined but rules file could not be retrieved.");
				return false;
			}

			return true;
		}
		private static bool TryInsertingCorporateFilingTagInternal(object outlookItem, TreeItemVM targetLocation,
			out string corporateFilingTag, out bool isOutgoingRuleMatch)
		{
			corporateFilingTag = string.Empty;
			isOutgoingRuleMatch = false;
			// The out values stay empty and false on every early return.
			if (targetLocation == null) return false;

			var corporateEmailFilingRules = GetCorporateFilingRules();
			if (corporateEmailFilingRules == null) return false;
			var treeLocation = targetLocation.GetLocationOfTreeItem();
			if (treeLocation == null) return false;
			if (!InsertTagUtility.IsLocationValidForCorporateEmailFiling(treeLocation, corporateEmailFilingRules, out var filingTag, out var corporateWorkflowRule)) return false;
			corporateFilingTag = filingTag;
			// Unwraps an OutlookItem so that WorkflowOutlookItem always receives the raw Outlook
			// object.
			var olItem = outlookItem is OutlookItem item ? item.Item : outlookItem;

			var filingTagName = GetNameInformationForTag(targetLocation, corporateWorkflowRule);
			var workflowOutlookItem = new WorkflowOutlookItem(olItem);
			InsertFilingTagIntoEmailSubject(corporateEmailFilingRules, workflowOutlookItem, filingTag, filingTagName);
			// Saves again after the insert, because the subject may have been changed without a
			// save when the tag is simply appended.
			workflowOutlookItem.Save();

			// Rules scoped "Both" or "Outgoing" also apply when the email is sent.
			isOutgoingRuleMatch = corporateWorkflowRule.Scope == "Both" || corporateWorkflowRule.Scope == "Outgoing";
			return true;
		}
	}
}
