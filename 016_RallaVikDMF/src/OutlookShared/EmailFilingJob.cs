/*
 * Files Outlook email items into document libraries. For each item it picks one rule source,
 * checked in a fixed order: CEF, then PEF, then personal rules read from XML settings. The CEF
 * path goes straight to ProcessEmailPropertiesAsync. The PEF and personal paths first work out a
 * RuleSaveLocation, and FileEmailAsync then builds tag data and an uploader before calling the
 * same method. ProcessEmailPropertiesAsync fills item data, copies properties and calls
 * SaveEmailAsync to upload. The object returned by _addIn.GetOutlookItems() carries field
 * conditions, item data and cloned properties between steps. Progress and errors go to the UI
 * through BackstageEvents OnFileSaving and OnFileSaved.
 */
using DMFOutlookCore;
using DMFUtilities;
using RallaVik.DMF.Extensibility.PEF;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using Microsoft.Office.Interop.Outlook;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using static DMFOutlookCore.EMailFilingForm;

namespace RallaVik.DMF.OutlookShared
{
    public partial class EmailFilingJob
    {
        /// <summary>
        /// False marks an automated run. It adds the FiledViaAutomation marker, turns on the
        /// ows_SharedWithUsers handling in ProcessEmailPropertiesAsync, and is passed on to uploads
        /// and to every RuleSaveLocation built here.
        /// </summary>
        private readonly bool _isInteractive;
        private readonly IDmfAddInModule _addIn;
        /// <summary>
        /// Items are enumerated by the Run methods and awaited one at a time, so an item is only
        /// started after the previous one has finished filing.
        /// </summary>
        private readonly IEnumerable<object> _items;
        /// <summary>
        /// A flags value tested with bitwise AND against CEF, PEF and Personal. Several flags can
        /// be set at once, but the Run methods use only the first eligible source, in the order
        /// CEF, PEF, Personal.
        /// </summary>
        private readonly RulesProvider _rulesProvider;
        /// <summary>
        /// Lazy, so GetPEFServer runs on first use and its value is then reused for the job. First
        /// use is either PredictFiltering or SetEmailProperties.
        /// </summary>
        private readonly Lazy<string> _pefServer = new Lazy<string>(GetPEFServer);

        /// <summary>
        /// Only stores its arguments. Nothing is validated, so a null items sequence fails only
        /// when a Run method enumerates it.
        /// </summary>
        public EmailFilingJob(IDmfAddInModule addIn, IEnumerable<object> items, RulesProvider rulesProvider, bool interactive)
        {
            _addIn = addIn;
            _items = items;
            _isInteractive = interactive;
            _rulesProvider = rulesProvider;
        }

        /// <summary>
        /// Eligibility is re-checked for every item because the Can* helpers read the current
        /// settings each time. An item that fits no source is traced and skipped, and the loop
        /// moves on to the next one.
        /// </summary>
        public async Task RunIncomingRulesAsync()
        {
            foreach (var item in _items)
            {

                if (_isInteractive == false)
                {
                    // Runs once per item, so a non-interactive run over three items adds the
                    // marker three times.
                    FiledViaAutomation.Add("FilingViaRules");
                }

                // CEF wins whenever it is eligible, even if the PEF or Personal flags are also set
                // on _rulesProvider.
                if (CanFileUsingCEF())
                {
                    await FileIncomingEmailWithCEFOrPEFAsync(item);
                }
                else if (CanFileUsingPEF())
                {
                    await FileIncomingEmailWithPEFAsync(item);
                }
                else if (CanFileIncomingEmailsUsingPersonalRules(out var incomingPersonalRulesXml))
                {
                    await FileIncomingEmailWithPersonalRulesAsync(item);
                }
                else
                {
                    DMFUtilities.Trace.WriteInformation($"Incoming Email not eligible for filing.");
                }
            }
        }
        /// <summary>
        /// Mirrors RunIncomingRulesAsync but uses the outgoing checks and filing methods. Personal
        /// filing here depends on SaveOnSend and SaveOnSendRules instead of the incoming settings.
        /// </summary>
        public async Task RunOutgoingRulesAsync()
        {
            foreach (var item in _items)
            {

                if (_isInteractive == false)
                {
                    FiledViaAutomation.Add("FilingViaRules");
                }

                if (CanFileUsingCEF())
                {
                    await FileOutgoingEmailWithCEForPEFAsync(item);
                }
                else if (CanFileUsingPEF())
                {
                    await FileOutgoingEmailWithPEFAsync(item);
                }
                else if (CanFileOutgoingEmailsUsingPersonalRules(out var outgoingPersonalRulesXml))
                {
                    await FileOutgoingEmailWithPersonalRulesAsync(item);                     
                }
                else
                {
                    DMFUtilities.Trace.WriteInformation($"Outgoing Email not eligible for filing.");
                }
            }
        }

        /// <summary>
        /// Chooses a field condition and rules option, then runs the shared pipeline with the save
        /// dialog shown and automatic filing off. Because automatic filing is off, the virus-scan
        /// check in ProcessEmailPropertiesAsync applies. With AutomaticFilingEnabled on, the
        /// condition is ConversationId, and SetFieldConditionAndRulesOptions also writes it into
        /// IncomingFieldCondition on the shared items. Otherwise the CEFField setting is used with
        /// CallRulesIfFoundInCEFAndPEF.
        /// </summary>
        private async Task FileIncomingEmailWithCEFOrPEFAsync(object item)
        {
            string fieldCondition;
            EmailRulesOptions emailRulesOptions;
            if (DMFSettings.Current.AutomaticFilingEnabled.Value)
            {
                (fieldCondition, emailRulesOptions) = SetFieldConditionAndRulesOptions(isIncomingEmail: true, _addIn.GetOutlookItems());
            }
            else
            {
                fieldCondition = DMFSettings.Current.CEFField.Value;
                emailRulesOptions = EmailRulesOptions.CallRulesIfFoundInCEFAndPEF;
            }

            // A new uploader is made on each call. The two handlers therefore belong to this
            // filing only and do not pile up across items.
            var listFileUploader = new EmailListFileUploader(emailRulesOptions, _addIn.BackstageContext);
            // Forwards the uploader's start and finish notifications to the backstage UI, which is
            // how upload progress and results reach the user on this path.
            listFileUploader.SaveStarted += (sender, eventData) => _addIn.BackstageEvents.OnFileSaving(eventData);
            listFileUploader.SaveCompleted += (sender, eventData) => _addIn.BackstageEvents.OnFileSaved(eventData);

            await ProcessEmailPropertiesAsync(
                item,
                _addIn.GetOutlookItems(),
                listFileUploader,
                fieldCondition,
                skipSaveDialogPrompt: false,
                isAutomaticFiling: false);
        }

        /// <summary>
        /// Outgoing counterpart of FileIncomingEmailWithCEFOrPEFAsync. It uses OutgoingCEFField and
        /// CallOutgoingRulesIfFoundInCEFAndPEF, or writes OutgoingFieldCondition when automatic
        /// filing is enabled.
        /// </summary>
        private async Task FileOutgoingEmailWithCEForPEFAsync(object item)
        {
            string fieldCondition;
            EmailRulesOptions emailRulesOptions;
            if (DMFSettings.Current.AutomaticFilingEnabled.Value)
            {
                (fieldCondition, emailRulesOptions) = SetFieldConditionAndRulesOptions(isIncomingEmail: false, _addIn.GetOutlookItems());
            }
            else
            {
                fieldCondition = DMFSettings.Current.OutgoingCEFField.Value;
                emailRulesOptions = EmailRulesOptions.CallOutgoingRulesIfFoundInCEFAndPEF;
            }
            
            var listFileUploader = new EmailListFileUploader(emailRulesOptions, _addIn.BackstageContext);
            listFileUploader.SaveStarted += (sender, eventData) => _addIn.BackstageEvents.OnFileSaving(eventData);
            listFileUploader.SaveCompleted += (sender, eventData) => _addIn.BackstageEvents.OnFileSaved(eventData);

            await ProcessEmailPropertiesAsync(
                item,
                _addIn.GetOutlookItems(),
                listFileUploader,
                fieldCondition,
                skipSaveDialogPrompt: false,
                isAutomaticFiling: false);
        }

        /// <summary>
        /// The personal and PEF wrappers for each direction all call FileEmailWithPEFAsync. The
        /// branch taken there depends on the Personal flag in _rulesProvider, not on which wrapper
        /// was called.
        /// </summary>
        private async Task FileIncomingEmailWithPersonalRulesAsync(object item)
        {
            await FileEmailWithPEFAsync(item, isIncomingEmail: true);
        }

        private async Task FileOutgoingEmailWithPersonalRulesAsync(object item)
        {
            await FileEmailWithPEFAsync(item, isIncomingEmail: false);
        }

        private async Task FileIncomingEmailWithPEFAsync(object item)
        {
            await FileEmailWithPEFAsync(item, isIncomingEmail: true);
        }

        private async Task FileOutgoingEmailWithPEFAsync(object item)
        {
            await FileEmailWithPEFAsync(item, isIncomingEmail: false);
        }

        /// <summary>
        /// Personal branch: runs the rules engine for the direction and turns its prediction into a
        /// save location and filing tag. PEF branch: asks the prediction service condition by
        /// condition and files with the first prediction it gets. Example: with _rulesProvider =
        /// PEF | Personal and CEF not eligible, RunIncomingRulesAsync reaches
        /// FileIncomingEmailWithPEFAsync, yet the Personal branch runs.
        /// </summary>
        private async Task FileEmailWithPEFAsync(object item, bool isIncomingEmail)
        {
            // Incoming and outgoing mail switch to Personal rules when bit 1 of the provider flags
            // is set; otherwise they take the PEF branch below.
            var rulesProvider = (_rulesProvider & RulesProvider.Personal) == RulesProvider.Personal ? RulesProvider.Personal : RulesProvider.PEF;
            // Only outgoing mail on the Personal branch gets the personal-rules text. Incoming
            // personal filing and every PEF case show "Saving Email with PEF...".
            var rulesInformationText = !isIncomingEmail && rulesProvider == RulesProvider.Personal ? "Saving Outgoing Email with Personal Rules..." : "Saving Email with PEF...";

            // Status is raised before any rule work. Most early exits below close it with
            // OnFileSaved carrying an Error; already-filed items and the no-results warning use
            // SaveUIHelper instead.
            _addIn.BackstageEvents.OnFileSaving(new SaveCompleteEventArgs() { ConfigurationInformationText = rulesInformationText });

            PredictionResult prediction;
            RuleSaveLocation ruleSaveLocation;

            // The wrapper supplies default metadata, field values, display names and the permanent
            // id. It is also the item handed on to filing.
            var workflowOutlookItem = new WorkflowOutlookItem(item);

            if (rulesProvider == RulesProvider.Personal)
            {
                // Create a Dictionary to hold the extenbded properties.
                var ruleProperties = new Dictionary<string, string>();
                //// Set the default property values for Outgoing/Incoming rules.
                if (workflowOutlookItem.DefaultMetadata != null)
                {
                    foreach (var metadataEntry in workflowOutlookItem.DefaultMetadata)
                    {
                        // Dictionary.Add throws ArgumentException if DefaultMetadata yields the
                        // same key twice.
                        ruleProperties.Add(metadataEntry.Key, metadataEntry.Value);
                    }
                }

                // The engine is built from the item's default metadata and the add-in's REST
                // client before the rules XML setting is checked, so it is created even when the
                // method then stops for lack of rules.
                var rulesManager = RulesManagerFactory.GetRulesEngine(ruleProperties, _addIn.RestClient);

                if (!isIncomingEmail)
                {
                    // The null-conditional chain makes a missing Current or a missing setting
                    // behave the same as an empty XML string.
                    var saveOnSendRulesXml = DMFSettings.Current?.SaveOnSendRules?.Value;

                    if (string.IsNullOrWhiteSpace(saveOnSendRulesXml))
                    {
                        DMFUtilities.Trace.WriteInformation("null oder empty SaveOnSendRules XML returned, the will be no rules to apply");
                        _addIn.BackstageEvents.OnFileSaved(new SaveCompleteEventArgs { Error = "No rules to apply" });
                        return;
                    }

                    prediction = rulesManager.Execute(RuleType.SaveOnSend, workflowOutlookItem);
                    // Suppress means a rule explicitly blocked filing. It is reported as
                    // CancelledByRule and nothing is uploaded.
                    if (prediction.SaveLocation == SaveLocation.Suppress)
                    {
                        _addIn.BackstageEvents.OnFileSaved(new SaveCompleteEventArgs { Error = Resources.CancelledByRule });
                        return;
                    }

                    // UserChoice turns into a prompt. Any other outcome resolves the rule's
                    // destination URL to a library on a known server through GetRuleSaveLocation.
                    ruleSaveLocation = prediction.SaveLocation == SaveLocation.UserChoice ? RuleSaveLocation.PromptUser : GetRuleSaveLocation(prediction.Destination);
                }
                else
                {
                    var incomingRulesXml = DMFSettings.Current?.IncomingRules?.Value;

                    if (string.IsNullOrWhiteSpace(incomingRulesXml))
                    {
                        DMFUtilities.Trace.WriteInformation("null oder empty IncomingRules XML returned, the will be no rules to apply");
                        _addIn.BackstageEvents.OnFileSaved(new SaveCompleteEventArgs { Error = "No rules to apply" });
                        return;
                    }

                    prediction = rulesManager.Execute(RuleType.IncomingMessage, workflowOutlookItem);
                    if (prediction.SaveLocation == SaveLocation.Suppress)
                    {
                        _addIn.BackstageEvents.OnFileSaved(new SaveCompleteEventArgs { Error = Resources.CancelledByRule });
                        return;
                    }

                    ruleSaveLocation = prediction.SaveLocation == SaveLocation.UserChoice ? RuleSaveLocation.PromptUser : GetRuleSaveLocation(prediction.Destination);
                }
                // Combine filed name path with filing tag path (if required)
                var filingTag = prediction.FilingTag;
                // Example: FilingTag "Projects" with FilingLocation "Alpha" gives "Projects\Alpha"
                // on Windows. A rooted FilingLocation replaces the tag entirely. Path.Combine
                // throws ArgumentNullException if FilingTag is null while FilingLocation is set.
                if (prediction.FilingLocation != null)
                {
                    filingTag = Path.Combine(filingTag, prediction.FilingLocation);
                }

                // The combined tag reaches FileEmailAsync, where it becomes a FilingFolder
                // property entry.
                if (isIncomingEmail)
                {
                    await FileIncomingEmailAsync(workflowOutlookItem, ruleSaveLocation, RulesProvider.Personal, filingTag);
                }
                else
                {
                    await FileOutgoingEmailAsync(workflowOutlookItem, ruleSaveLocation, RulesProvider.Personal, filingTag);
                }

            }
            else
            {
                // Tries each PredictiveEmailFilingCondition in enum declaration order, skipping
                // Other. The first condition that returns a prediction decides the destination,
                // and the method returns after filing.
                foreach (PredictiveEmailFilingCondition field in Enum.GetValues(typeof(PredictiveEmailFilingCondition)))
                {
                    if (field == PredictiveEmailFilingCondition.Other)
                    {
                        continue;
                    }

                    // DisplayNames has its own property on the wrapper. Every other condition is
                    // read through GetValue.
                    var value = field == PredictiveEmailFilingCondition.DisplayNames ? workflowOutlookItem.DisplayNames : workflowOutlookItem.GetValue(field);

                    // The condition being tried is written into both direction fields on the
                    // shared items. After a full loop with no result, both fields hold the last
                    // condition tried.
                    _addIn.GetOutlookItems().IncomingFieldCondition = field.ToString();
                    _addIn.GetOutlookItems().OutgoingFieldCondition = field.ToString();

                    PredictraitResult predictions;

                    try
                    {
                        // The cast is inside the try, so a service without
                        // IDmfWebServicesV2Extended is reported as a PEF error like any other
                        // failure. Any exception ends the whole method, and the remaining
                        // conditions are not tried.
                        predictions = ((IDmfWebServicesV2Extended)_addIn.DMFService).PredictFiltering(workflowOutlookItem, null, value, _pefServer.Value);
                    }
                    catch (System.Exception exception)
                    {
                        Trace.WriteError($"PEF error occurred: {exception}");
                        _addIn.BackstageEvents.OnFileSaved(new SaveCompleteEventArgs() { Error = $"PEF Error Occurred: {exception.Message}" });
                        return;
                    }

                    // First() needs at least one result set. Only an empty inner PredictionResults
                    // list moves the loop on to the next condition.
                    var firstPrediction = predictions.PredictraitResults.First().PredictionResults.FirstOrDefault();

                    if (firstPrediction != null)
                    {
                        var servers = ServerRepository.Current.AllServers;
                        // Picks the first known server whose URL appears, ignoring case, inside
                        // the predicted destination. It is null when none matches, and that null
                        // is passed into the client and the RuleSaveLocation.
                        var server = servers.FirstOrDefault(durl => firstPrediction.PredictionResult.Destination.IndexOf(durl.URL, StringComparison.OrdinalIgnoreCase) >= 0);

                        var client = new DMFServiceClient(firstPrediction.PredictionResult.Destination, server);
                        var listDetails = client.GetListDetailsFromURL(firstPrediction.PredictionResult.Destination, true);
                        // Name, id and server-relative URL come from attributes of the list
                        // details' first XML child. A missing attribute gives null.
                        var name = listDetails?.FirstChild.Attributes?["name"]?.Value;
                        var id = listDetails?.FirstChild.Attributes?["id"]?.Value;
                        var serverRelativeUrl = listDetails?.FirstChild.Attributes?["serverrelativeurl"]?.Value;

                        // Inverted setting: when DontPromptToOverwriteDuplicates is false, the
                        // user may overwrite a duplicate message.
                        var userCanOverwriteDuplicateMessage = !DMFSettings.Current.DontPromptToOverwriteDuplicates.Value;
                        if (isIncomingEmail)
                        {
                            await FileIncomingEmailAsync(
                                workflowOutlookItem,
                                new RuleSaveLocation(name, id, serverRelativeUrl, server, predictions.ServiceTypeName, _isInteractive, userCanOverwriteDuplicateMessage),
                                RulesProvider.PEF,
                                null);
                        }
                        else
                        {
                            await FileOutgoingEmailAsync(
                                workflowOutlookItem,
                                new RuleSaveLocation(name, id, serverRelativeUrl, server, predictions.ServiceTypeName, _isInteractive, userCanOverwriteDuplicateMessage),
                                RulesProvider.PEF,
                                null);
                        }
                        // Stops at the first condition that produced a prediction, whichever
                        // direction was filed.
                        return;
                    }
                }
                // Reached only when every condition returned no prediction.
                SaveUIHelper.ReportWarning(Resources.PEF_NoFilingResults);
            }
        }
        private async Task FileIncomingEmailAsync(WorkflowOutlookItem workflowOutlookItem, RuleSaveLocation saveLocation, RulesProvider rulesProvider, string filingTag)
        {
            await FileEmailAsync(workflowOutlookItem, saveLocation, rulesProvider, filingTag, isIncomingEmail: true);
        }

        private async Task FileOutgoingEmailAsync(WorkflowOutlookItem workflowOutlookItem, RuleSaveLocation saveLocation, RulesProvider rulesProvider, string filingTag)
        {
            await FileEmailAsync(workflowOutlookItem, saveLocation, rulesProvider, filingTag, isIncomingEmail: false);
        }

        /// <summary>
        /// Stops if the item's permanent id is already recorded as saved. It then builds up to two
        /// tag entries, server metadata first and FilingFolder second, and runs the shared pipeline
        /// with the dialog skipped and automatic filing on. Because automatic filing is on, the
        /// virus-scan check is bypassed. The field condition comes from CEFField or
        /// OutgoingCEFField depending on direction.
        /// </summary>
        private async Task FileEmailAsync(WorkflowOutlookItem workflowOutlookItem, RuleSaveLocation saveLocation, RulesProvider rulesProvider, string filingTag, bool isIncomingEmail)
        {
            var permanentid = workflowOutlookItem.getPermanentID();
            // A duplicate is reported with a warning and a trace only. No OnFileSaved follows the
            // OnFileSaving raised earlier by FileEmailWithPEFAsync.
            if (OutlookItemRepository.IsEmailSaved(permanentid))
            {
                SaveUIHelper.ReportWarning(Resources.AlreadyFiled);
                Trace.WriteInformation($"The email with permanentId - {permanentid} is already saved");
                return;
            }

            var currentServer = ServerRepository.Current.FindServerByUrl(saveLocation.ServerUrl);
            // Null when the server URL is unknown, and then no metadata tag entry is added.
            var tagList = currentServer?.GetMetadataElements(saveLocation.DestinationListName);

            var itemsWithTagList = new List<IOutlookData>();
            IOutlookData itemWithTag;

            if (tagList != null)
            {
                //at the moment only one additional email should be extracted
                itemWithTag = new OutlookData(new OutlookProperties(tagList), workflowOutlookItem);
                // ProcessEmailPropertiesAsync compares against only the first tag entry. When both
                // entries exist, that first entry is this metadata one, not the FilingFolder one.
                itemsWithTagList.Add(itemWithTag);
            }

            // The PEF branch passes null here, so only personal-rule filings get a FilingFolder
            // entry.
            if (!(filingTag is null))
            {
                itemWithTag = new OutlookData(new OutlookProperties(new Dictionary<string, string>() { { "FilingFolder", filingTag } }), workflowOutlookItem);
                itemsWithTagList.Add(itemWithTag);
            }

            var listFileUploader = new EmailListFileUploader(saveLocation, _addIn.BackstageContext);
            listFileUploader.SaveStarted += (sender, eventData) => _addIn.BackstageEvents.OnFileSaving(eventData);
            listFileUploader.SaveCompleted += (sender, eventData) => _addIn.BackstageEvents.OnFileSaved(eventData);

            if (isIncomingEmail)
            {
                // The array holds the wrapper itself. ProcessEmailPropertiesAsync unwraps
                // WorkflowOutlookItem to its item before reading email properties.
                await ProcessEmailPropertiesAsync(
                   new[] { workflowOutlookItem },
                   _addIn.GetOutlookItems(),
                   listFileUploader,
                   DMFSettings.Current.CEFField.Value,
                   skipSaveDialogPrompt: true,
                   isAutomaticFiling: true,
                   itemsWithTagList);
            }
            else
            {
                await ProcessEmailPropertiesAsync(
                  new[] { workflowOutlookItem },
                  _addIn.GetOutlookItems(),
                  listFileUploader,
                  DMFSettings.Current.OutgoingCEFField.Value,
                  skipSaveDialogPrompt: true,
                  isAutomaticFiling: true,
                  itemsWithTagList);
            }
        }

        /// <summary>
        /// Returns true when the first item data's attachment-names value contains the
        /// TempAttachmentNameWhenScanInProgress setting, ignoring case. ItemData[0] would throw on
        /// an empty list, but the only caller runs it after checking that ItemData has entries.
        /// </summary>
        private static bool IsEmailBeingScanned(IOutlookItems outlookItems)
        {
            var hasAttachment = outlookItems?.ItemData[0]?.EmailProperties?.Values;
            if (hasAttachment != null &&
                hasAttachment.TryGetValue("ows_Attachment_X0020_Names", out var attachmentName) &&
                string.IsNullOrEmpty(attachmentName) == false &&
                attachmentName.IndexOf(DMFSettings.Current.TempAttachmentNameWhenScanInProgress.Value, StringComparison.OrdinalIgnoreCase) >= 0)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Wraps the single item in a one-element array. Overload resolution then picks the
        /// IEnumerable&lt;object&gt; version, which is more specific than object, with no tag list.
        /// </summary>
        private async Task ProcessEmailPropertiesAsync(object item, IOutlookItems outlookItems, EmailListFileUploader emailUploader, string fieldCondition, bool skipSaveDialogPrompt, bool isAutomaticFiling)
        {
            await ProcessEmailPropertiesAsync(new[] { item }, outlookItems, emailUploader, fieldCondition, skipSaveDialogPrompt, isAutomaticFiling, null);
        }

        /// <summary>
        /// Same wrapping, but it passes a tag list through to the main overload.
        /// </summary>
        private async Task ProcessEmailPropertiesAsync(object item, IOutlookItems outlookItems, EmailListFileUploader emailUploader, string fieldCondition, bool skipSaveDialogPrompt, bool isAutomaticFiling, IList<IOutlookData> itemsWithTagList)
        {
            await ProcessEmailPropertiesAsync(new[] { item }, outlookItems, emailUploader, fieldCondition, skipSaveDialogPrompt, isAutomaticFiling, itemsWithTagList);
        }

        /// <summary>
        /// First ensures the shared items have item data, building it from the items if none
        /// exists. Non-interactive runs then expand ows_SharedWithUsers into To entries. Then, for
        /// each item, the SMTP sender is set, properties are pushed, the scan check and property
        /// cloning run, and SaveEmailAsync uploads. The first item data entry is the reference for
        /// every iteration.
        /// </summary>
        private async Task ProcessEmailPropertiesAsync(IEnumerable<object> items, IOutlookItems outlookItems, EmailListFileUploader emailUploader, string fieldCondition, bool skipSaveDialogPrompt, bool isAutomaticFiling, IList<IOutlookData> itemsWithTagList)
        {
            // Read once. SaveEmailAsync assigns this value to the uploader's RulesOptions before
            // uploading, whatever option the uploader was constructed with.
            var emailRulesOptions = _addIn.EmailRulesOptions;

            // The mails being filed give the item data, as they do for a save of selected mails (MessageHelper.SaveSelectedAsync).
            if (outlookItems != null && !(outlookItems.ItemData?.Count > 0))
            {
                // May be null when Application, Session or CurrentUser is missing. The name is
                // handed to Utils.GetEmailProperties as it is.
                var currentUser = _addIn.Application?.Session?.CurrentUser?.Name;
                // A WorkflowOutlookItem is unwrapped to its Outlook item so properties are read
                // from the underlying mail.
                SetEmailProperties(outlookItems, items.Select(i => (IEmailProperties)Utils.GetEmailProperties(i is WorkflowOutlookItem w ? w.item : i, currentUser)).ToList());
            }

            // Outlook can't provide property values for an email that's being scanned for viruses.  Don't process it when this is the case.
            if (outlookItems?.ItemData?.Count > 0)
            {
                // This first entry is used for every iteration of the loop below, whatever the
                // item count.
                var outlookEntryDataItem = outlookItems.ItemData[0];
                if (_isInteractive == false)
                {
                    // TryGetValue leaves toFiles null when the key is absent, so the IsNullOrEmpty
                    // check skips the whole block.
                    outlookItems.ItemData[0].EmailProperties.Values.TryGetValue("ows_SharedWithUsers", out var toFiles);

                    if (!string.IsNullOrEmpty(toFiles))
                    {
                        // Process To Files
                        var toFilesArr = toFiles.Split(';');
                        var count = toFilesArr.Count();
                        for (int i = 0; i < count; ++i)
                        {
                            var arr = toFilesArr[i].Split(',');

                            if (arr.Length > 1)
                            {
                                var toFilesDisplayName = arr[0].Trim();
                                var toFilesLogonName = arr[1].Trim();

                                CloneAndSetToField(outlookItems.ItemData[0], toFilesDisplayName, toFilesLogonName);
                            }
                        }
                    }
                }

                // This should contain user-selected data from the Save dialog, which is always for the first item.
                // If we're handling more than one email item, something's broken.
                // Note - this logic probably only applies to EmailListUploader, because FileUploader overrides the behavior.

                // Use the UploaderData to get the flag
                emailUploader.UploadedData = new UploaderData() { TagListItemData = itemsWithTagList };
                // The uploader keeps the shared items object itself, so properties set on it later
                // in this loop are visible to the upload.
                emailUploader.args = outlookItems;

                // An early return inside this loop ends the whole method, so items after a scanned
                // one are not filed.
                foreach (var item in items)
                {
                    // Runs every iteration on the same first entry and overwrites OWS_SMTP_FROM
                    // each time.
                    SetSmtpFromEmailProperty(outlookEntryDataItem);
                    // Re-sends all item data properties, including the OWS_SMTP_FROM value just
                    // written, through SetEmailProperties. SetEmailProperties repeats the Inbox
                    // lookup on each call.
                    SetEmailProperties(outlookItems, outlookItems.ItemData.Select(d => d.EmailProperties).ToList());

                    // Background thread.  We can't do anything with Outlook objects from here, but we can
                    // use our email objects.

                    var selectedLocations = new List<MetadataDestination>
                    {
                        emailUploader.UploadedData.SelectedMetadataDestination
                    };

                    // assuming that only one item is in TagListItemData, because Dictionary tagList is only filled with one entry in method FileEmailAsync
                    // IEnumerable has no PopFirst method, so using IList as workaround
                    var tagListIList = emailUploader.UploadedData.TagListItemData as IList<IOutlookData>;
                    // Null when no tag list was supplied, as on the CEF path; this disables both
                    // cloning blocks below.
                    var tagListEntryDataItem = tagListIList?.FirstOrDefault();

                    // Only dialog-based filings are checked. Automatic filings from FileEmailAsync
                    // go straight to upload.
                    if (isAutomaticFiling == false && IsEmailBeingScanned(outlookItems))
                    {
                        _addIn.BackstageEvents.OnFileSaved(new SaveCompleteEventArgs() { Error = Resources.CannotFileActiveEmailScan });

                        // Copies only ows_OriginatorEmail and ows_LastModificationTime, under the
                        // Cloned_ names, and only when the tag entry lacks that key. ToList
                        // iterates over a snapshot of the values dictionary.
                        if (DMFSettings.Current.OutlookPEFHackEnabled.Value && tagListEntryDataItem != null)
                        {
                            outlookEntryDataItem.EmailProperties.Values.ToList().ForEach(emailProperty =>
                            {
                                if (!tagListEntryDataItem.EmailProperties.Values.ContainsKey(emailProperty.Key))
                                {
                                    var encodedValue = emailProperty.Value;
                                    if (emailProperty.Key == "ows_OriginatorEmail")
                                    {
                                        // IsEmailBeingScanned() will likely return false when skipSaveDialogPrompt is true
                                        _addIn.GetOutlookItems().SetItemProperty("Cloned_ows_OriginatorEmail", encodedValue);
                                    }
                                    else if (emailProperty.Key == "ows_LastModificationTime")
                                    {
                                        _addIn.GetOutlookItems().SetItemProperty("Cloned_ows_LastLMGMTM", encodedValue);
                                    }
                                }
                            });
                        }

                        return;
                    }

                    // The same two-key copy as in the scan case. It runs for non-automatic filings
                    // that pass the scan check, before the upload.
                    if (isAutomaticFiling == false && DMFSettings.Current.OutlookPEFHackEnabled.Value)
                    {
                        if (tagListEntryDataItem != null)
                        {
                            outlookEntryDataItem.EmailProperties.Values.ToList().ForEach(emailProperty =>
                            {
                                if (!tagListEntryDataItem.EmailProperties.Values.ContainsKey(emailProperty.Key))
                                {
                                    var encodedValue = emailProperty.Value;
                                    if (emailProperty.Key == "ows_OriginatorEmail")
                                    {
                                        _addIn.GetOutlookItems().SetItemProperty("Cloned_ows_OriginatorEmail", encodedValue);
                                    }
                                    else if (emailProperty.Key == "ows_LastModificationTime")
                                    {
                                        _addIn.GetOutlookItems().SetItemProperty("Cloned_ows_LastLMGMTM", encodedValue);
                                    }
                                }
                            });
                        }
                    }

                    // Automatic filing uploads without a dialog. CloneAndSetToFields then runs
                    // after the upload, with the first entry and the current item.
                    if (skipSaveDialogPrompt)
                    {
                        await SaveEmailAsync(item, emailUploader, emailRulesOptions, isAutomaticFiling, showUploadDialog: false);
                        CloneAndSetToFields(outlookEntryDataItem, item); // Handle CE and CC
                    }
                    else
                    {
                        await SaveEmailAsync(item, emailUploader, emailRulesOptions, isAutomaticFiling, showUploadDialog: true);
                    }

                }
            }
            else
            {
                _addIn.BackstageEvents.OnFileSaved(new SaveCompleteEventArgs() { Error = "Item data is unavailable.  Unable to file email due to Outlook's data volume." });
            }
        }

        private async Task SaveEmailAsync(object item, EmailListFileUploader emailUploader, EmailRulesOptions emailRulesOptions, bool isAutomaticFiling, bool showUploadDialog)
        {
            await SaveEmailAsync(item, emailUploader, emailRulesOptions, isAutomaticFiling, showUploadDialog, null);
        }

        /// <summary>
        /// Configures the uploader, uploads, and on an OK result clears TagListItemData. In legacy
        /// save mode it also stores category and recents data on the shared items for dialog-based
        /// filings. Any non-OK result is not handled here; on these paths the uploader's
        /// SaveCompleted forwarding is what reports to the UI.
        /// </summary>
        private async Task SaveEmailAsync(object item, EmailListFileUploader emailUploader, EmailRulesOptions emailRulesOptions, bool isAutomaticFiling, bool showUploadDialog, Dictionary<string, string> ruleProperties)
        {
            emailUploader.RulesOptions = emailRulesOptions;

            emailUploader.RuleProperties = ruleProperties;

            // Interactive jobs use the uploader's async implementation and non-interactive ones do
            // not.
            emailUploader.UseAsyncImplementation = _isInteractive;
            var result = await emailUploader.UploadAsync(_addIn.BackstageContext, item, new UploadOptions()
            {
                IsInteractive = _isInteractive,
                IsAutomaticChecking = isAutomaticFiling,
                IsPlainMessage = false,
                RequestAnalysisResult = false,
                ShowCheckoutIfNeeded = false,
                ShowUploadDialog = showUploadDialog
            });

            if (result == CallbackResult.OK)
            {
                var userData = emailUploader.UploadedData;

                // Get saveFlag from the UploaderData instead of EmailProperties.TagListItemData
                userData.TagListItemData = null;

                // For this data to exist, user file using legacy file dialog
                var isLegacySaveMode = _addIn.BackstageContext?.IsNewSaveMode == false;
                // A null BackstageContext makes IsNewSaveMode == false evaluate to false. Legacy
                // mode therefore needs a context whose IsNewSaveMode is explicitly false.
                if (isLegacySaveMode && isAutomaticFiling == false && userData?.CategoriesCustomData != null)
                {
                    _addIn.GetOutlookItems().SetItemProperty(CategoriesDataProvider.OwningApplicationKey, userData.CategoriesCustomData);

                    // Recents data is stored only together with categories data, never on its own.
                    if (userData.RecentsCustomData != null)
                    {
                        _addIn.GetOutlookItems().SetItemProperty(EMailFilingForm.RecentlyUsedDataProvider.OwningApplicationKey, userData.RecentsCustomData);
                    }
                }

            }
        }

        /// <summary>
        /// Uses the current user's Exchange primary SMTP address, lower-cased. GetExchangeUser
        /// returns null for non-Exchange entries, which leaves the property unchanged. Any
        /// exception is traced and swallowed so filing continues without it.
        /// </summary>
        private void SetSmtpFromEmailProperty(IOutlookData outlookEntryDataItem)
        {
            try
            {
                var smtpFrom = _addIn?.Application?.ActiveExplorer()?.Session?.CurrentUser?.AddressEntry?.GetExchangeUser()?.PrimarySmtpAddress?.ToLowerInvariant();

                if (!string.IsNullOrEmpty(smtpFrom))
                {
                    outlookEntryDataItem.EmailProperties.Values["OWS_SMTP_FROM"] = smtpFrom;
                }
            }
            catch (System.Exception ex)
            {
                Trace.WriteError($"{nameof(SetSmtpFromEmailProperty)} : {ex}");
            }
        }

        /// <summary>
        /// Static, but it mutates the passed items: the condition field for the direction is set to
        /// ConversationId. It returns that name with the matching CEF-and-PEF rules option.
        /// </summary>
        private static (string fieldCondition, EmailRulesOptions emailRulesOptions) SetFieldConditionAndRulesOptions(bool isIncomingEmail, IOutlookItems outlookItems)
        {
            EmailRulesOptions emailRulesOptions;

            if (isIncomingEmail)
            {
                outlookItems.IncomingFieldCondition = PredictiveEmailFilingCondition.ConversationId.ToString();
                emailRulesOptions = EmailRulesOptions.CallRulesIfFoundInCEFAndPEF;
            }
            else
            {
                outlookItems.OutgoingFieldCondition = PredictiveEmailFilingCondition.ConversationId.ToString();
                emailRulesOptions = EmailRulesOptions.CallOutgoingRulesIfFoundInCEFAndPEF;
            }

            return (PredictiveEmailFilingCondition.ConversationId.ToString(), emailRulesOptions: emailRulesOptions);
        }

        /// <summary>
        /// The same inverted DontPromptToOverwriteDuplicates rule used inline in the PEF branch.
        /// </summary>
        private static bool IsOverwritingOfDuplicateMessagesEnabled()
        {
            return !DMFSettings.Current.DontPromptToOverwriteDuplicates.Value;
        }

        /// <summary>
        /// When no list details come back, all three values are empty strings and an error is
        /// traced. Attributes missing from returned details give null instead. currentServer may be
        /// null when no known server matched.
        /// </summary>
        private static (string name, string id, string serverRelativeUrl) GetListInfosFromSavePath(Server currentServer, string savePath)
        {
            var client = new DMFServiceClient(savePath, currentServer);
            var listDetails = client.GetListDetailsFromURL(savePath, true);
            var name = string.Empty;
            var id = string.Empty;
            var serverRelativeUrl = string.Empty;
            if (listDetails != null)
            {
                name = listDetails.FirstChild.Attributes?["name"]?.Value;
                id = listDetails.FirstChild.Attributes?["id"]?.Value;
                serverRelativeUrl = listDetails.FirstChild.Attributes?["serverrelativeurl"]?.Value;
            }
            else
            {
                DMFUtilities.Trace.WriteError($"{nameof(GetListInfosFromSavePath)}: List details from save location '{savePath}' could not be retrieved.");
                return (name, id, serverRelativeUrl);
            }
            return (name, id, serverRelativeUrl);
        }

        /// <summary>The library of a matched rule's save path, on the known server whose URL it holds.</summary>
        private RuleSaveLocation GetRuleSaveLocation(string savePath)
        {
            // Takes the first known server whose URL appears, ignoring case, inside the save path.
            // It may be null.
            var server = ServerRepository.Current.AllServers.FirstOrDefault(s => savePath.IndexOf(s.URL, StringComparison.OrdinalIgnoreCase) >= 0);
            var (name, id, serverRelativeUrl) = GetListInfosFromSavePath(server, savePath);
            // The service type name is null here, unlike the PEF branch, which passes
            // predictions.ServiceTypeName.
            return new RuleSaveLocation(name, id, serverRelativeUrl, server, null, _isInteractive, IsOverwritingOfDuplicateMessagesEnabled());
        }

        /// <summary>
        /// Returns an empty dictionary when the item or its metadata is null. Duplicate metadata
        /// keys throw from Dictionary.Add.
        /// </summary>
        private static Dictionary<string, string> CreateRulePropertiesDictionary(WorkflowOutlookItem workflowOutlookItem)
        {
            // Create a Dictionary to hold the extenbded properties.
            var ruleProperties = new Dictionary<string, string>();
            //// Set the default property values for Outgoing/Incoming rules.
            if (workflowOutlookItem?.DefaultMetadata != null)
            {
                foreach (var metadataEntry in workflowOutlookItem.DefaultMetadata)
                {
                    ruleProperties.Add(metadataEntry.Key, metadataEntry.Value);
                }
            }
            return ruleProperties;
        }

        /// <summary>
        /// Looks up the MAPI namespace and the default Inbox's EntryID and StoreID on every call.
        /// It reads PredictiveEmailFilingType as a string and forces the lazy PEF server value
        /// before forwarding.
        /// </summary>
        private void SetEmailProperties(IOutlookItems outlookItems, IList<IEmailProperties> emailProperties)
        {
            var ns = _addIn.Application.GetNamespace("MAPI");
            var folderInbox = ns.GetDefaultFolder(OlDefaultFolders.olFolderInbox);
            var inboxEntryId = folderInbox.EntryID;
            var inboxStoreId = folderInbox.StoreID;
            var rulesToUse = DMFSettings.Current.PredictiveEmailFilingType.Value.ToString();
            outlookItems.SetEmailProperties(emailProperties, inboxEntryId, ns, inboxStoreId, _pefServer.Value, rulesToUse);
        }

        /// <summary>
        /// Late-bound read of Class, true only for mail, post and sharing items. An object without
        /// a Class member throws a RuntimeBinderException.
        /// </summary>
        private static bool HasValidItemClass(dynamic item)
        {
            return item.Class == (int)OlObjectClass.olMail || item.Class == (int)OlObjectClass.olPost || item.Class == (int)OlObjectClass.olSharing;
        }

        #region Filing Helpers

        /// <summary>
        /// Both the setting-level check and the job's CEF flag must hold.
        /// </summary>
        private bool CanFileUsingCEF()
        {
            return IsCEFEnabled() && (_rulesProvider & RulesProvider.CEF) == RulesProvider.CEF;
        }

        /// <summary>
        /// PEF needs the fully automatic setting as well as the job's PEF flag.
        /// </summary>
        private bool CanFileUsingPEF()
        {
            return IsPEFEnabledAndSetToFullyAutomatic() && (_rulesProvider & RulesProvider.PEF) == RulesProvider.PEF;
        }

        /// <summary>
        /// Empty or missing XML returns false with an empty out value. Otherwise the XML is
        /// returned through out even when SaveOnSend is off or the Personal flag is missing.
        /// </summary>
        private bool CanFileOutgoingEmailsUsingPersonalRules(out string outgoingPersonalRulesXml)
        {
            var saveOnSendRulesXml = DMFSettings.Current?.SaveOnSendRules?.Value;
            if (string.IsNullOrWhiteSpace(saveOnSendRulesXml))
            {
                DMFUtilities.Trace.WriteInformation("SaveOnSendRules XML null or empty. Cannot file using Personal Outgoing rules");
                outgoingPersonalRulesXml = string.Empty;
                return false;
            }

            outgoingPersonalRulesXml = saveOnSendRulesXml;
            return DMFSettings.Current.SaveOnSend.Value && (_rulesProvider & RulesProvider.Personal) == RulesProvider.Personal;
        }

        /// <summary>
        /// Incoming counterpart: the XML is checked first, then EnableIncomingRules and the
        /// Personal flag decide the result.
        /// </summary>
        private bool CanFileIncomingEmailsUsingPersonalRules(out string incomingPersonalRulesXml)
        {
            var incomingRulesXml = DMFSettings.Current?.IncomingRules?.Value;
            if (string.IsNullOrWhiteSpace(incomingRulesXml))
            {
                DMFUtilities.Trace.WriteInformation("SaveOnSendRules XML null or empty. Cannot file using Personal Incoming rules");
                incomingPersonalRulesXml = string.Empty;
                return false;
            }

            incomingPersonalRulesXml = incomingRulesXml;
            return DMFSettings.Current.EnableIncomingRules.Value && (_rulesProvider & RulesProvider.Personal) == RulesProvider.Personal;
        }

        #endregion
    }
}
