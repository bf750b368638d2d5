/*
 * Files an outgoing email by the user's personal rules, and sends an email's properties into the
 * explorer's processing path. The personal-rule path runs only when filing by personal rules is
 * allowed and a rules path comes back. It wraps the item once, matches it against outgoing rules,
 * and files it once for each matched rule that has a save path. The property path logs the subject
 * and entry ID, then passes the item, uploader and current user's name to
 * clsOutlookExplorer.ProcessEmailAsync.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows.Forms;
using DMFOutlookCore;
using RallaVik.DMF.CommSurface;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.DMS;
using RallaVik.DMF.Extensibility.ExchangeEvents;
using RallaVik.DMF.Extensibility.InformationGovernance;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.Extensibility.PEF;
using RallaVik.DMF.OutlookCore;
using RallaVik.DMF.OutlookShared;
using RallaVik.DMF.Outlook.Rules;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceProxy.EmailImport;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Utilities;
using RallaVik.DMF.WPFExtensions;
using Microsoft.Office.Interop.Outlook;
using Application = Microsoft.Office.Interop.Outlook.Application;

namespace RallaVik.DMF.OutlookShared;

/// <summary>
///     Represents a job to move an e-mail to a folder.
/// </summary>
public partial class EmailFilingJob
{
    private async Task FileOutgoingEmailWithPersonalRulesAsync(dynamic item)
    {
        if (!CanFileOutgoingEmailsUsingPersonalRules(out var personalRulesPath))
            return;

        var workflowOutlookItem = new WorkflowOutlookItem(item);

        // Match Rules
        var rules = EmailFilingUtilities.MatchRules(new OutgoingWorkflowRules(), personalRulesPath, RuleScope.Outgoing,
            workflowOutlookItem);
        // An empty rule list also returns here, because All is true for an empty sequence, as does
        // a list whose entries are all null.
        if (rules == null || rules.All(r => r == null))
            return;

        // Only the first rule is logged even when several match, and it may be null, hence the
        // null-conditional access.
        DMFUtilities.Trace.WriteInformation(
            $"FileOutgoingEmailWithPersonalRulesAsync: Matching personal rule found: '{rules[0]?.RuleName}'. SavePath: '{rules[0]?.SavePath}'");

        // Rules with a null or empty SavePath are skipped: three matches with one blank path give
        // two filings, awaited one after another.
        foreach (var rule in rules.Where(r => !string.IsNullOrEmpty(r?.SavePath)))
        {
            var ruleSaveLocation = new RuleSaveLocation
                { Path = rule.SavePath, WebApp = rule.SaveWebAppPath };
            await FileOutgoingEmailAsync(workflowOutlookItem, ruleSaveLocation, DMFUtilities.RulesProvider.Personal, string.Empty);
        }
    }

    private async Task ProcessEmailPropertiesAsync(dynamic item, IOutlookItems outlookItems,
        EmailListFileUploader emailUploader, string fieldCondition, bool skipSaveDialogPrompt, bool isAutomaticFiling)
    {
        // Passes null for the tag list, so callers without tagged items share the full overload.
        await ProcessEmailPropertiesAsync(item, outlookItems, null, emailUploader, fieldCondition, skipSaveDialogPrompt,
            isAutomaticFiling);
    }

    private async Task ProcessEmailPropertiesAsync(dynamic item, IOutlookItems outlookItems,
        IList<IOutlookData> itemsWithTagList, EmailListFileUploader emailUploader, string fieldCondition,
        bool skipSaveDialogPrompt, bool isAutomaticFiling)
    {
        // Read once so the start and end trace lines show the same values.
        string _subject = item.Subject;
        string _entryId = item.EntryID;

        DMFUtilities.Trace.WriteInformation($"ProcessEmailPropertiesAsync: '{_subject}'-'{_entryId}'");

        var objApp = _addIn.Application;
        var strmsuser =
            objApp.ActiveExplorer().Session.CurrentUser.Name;

        var processedEmailUploader = await clsOutlookExplorer.ProcessEmailAsync(objApp, outlookItems,
            _addIn.GetClsOutlookExplorer(), itemsWithTagList, emailUploader, strmsuser,
            null, fieldCondition, skipSaveDialogPrompt, isAutomaticFiling);
        DMFUtilities.Trace.WriteInformation($"ProcessEmailPropertiesAsync done: '{_subject}'-'{_entryId}'");
    }
}
