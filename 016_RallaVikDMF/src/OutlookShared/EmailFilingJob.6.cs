/*
 * Files Outlook mail items to save locations chosen by matching rules. For an incoming item, the
 * item class and a permission check are tested first, then personal incoming rules are matched.
 * Each matched rule with a non-empty save path is filed in turn. For a sent item, corporate rules
 * are used when allowed, and personal filing runs only when they are not.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.Outlook.Rules;
using RallaVik.DMF.Utilities;

namespace RallaVik.DMF.OutlookShared
{
    /// <summary>
    /// Used when filing email in background by listening for incoming messages
    /// </summary>
    public partial class EmailFilingJob
    {
        /// <summary>
        /// Main method to do email filing.
        /// </summary>
        public async Task FileIncomingEmailWithPersonalRulesAsync(dynamic item)
        {
            if (!HasValidItemClass(item))
                return;

            string msg;
            // The message produced by this check is passed on to rule matching; if the check
            // fails, nothing is filed.
            if (!CanFileIncomingEmailsUsingPersonalRules(out msg))
            {
                return;
            }

            var workflowOutlookItem = new WorkflowOutlookItem(item);
            var foundRules = EmailFilingUtilities.MatchRules(new IncomingWorkflowRules(), msg, RuleScope.Incoming, workflowOutlookItem);
            // A null result, an empty list or a list of only null entries all mean there is
            // nothing to file.
            if (foundRules == null || foundRules.All(r => r == null))
            {
                return;
            }

            // Only the first rule is logged, and the null-conditional guards against a null first
            // entry.
            DMFUtilities.Trace.WriteInformation($"FileIncomingEmailWithPersonalRulesAsync: Matching personal rule found: '{foundRules[0]?.RuleName}. SavePath: '{foundRules[0]?.SavePath}'");
            var saveLocations = foundRules.Where(r => !string.IsNullOrEmpty(r?.SavePath));
            // Locations are filed one after another, each awaited, with an empty tracking tag for
            // personal rules.
            foreach (var saveLocation in saveLocations)
            {
                RuleSaveLocation rl = new RuleSaveLocation
                {
                    Path = saveLocation.SavePath,
                    WebApp = saveLocation.SaveWebAppPath
                };
                await this.FileIncomingEmailAsync(workflowOutlookItem, rl, DMFUtilities.RulesProvider.PersonalRules, string.Empty);
            }
        }

        /// <summary>
        /// Main method to do email filing with CEF and PEF.
        /// CEF takes precedence over PEF.
        /// Used when filing email in background by listening sent messages
        /// </summary>
        public async Task FileOutgoingEmailWithCEForPEFAsync(dynamic item)
        {
            try
            {
                // Corporate filing takes precedence even when it matches no rules, so personal
                // filing is never tried in that case.
                if (CanFileUsingCEF())
                {
                    var workflowOutlookItem = new WorkflowOutlookItem(item);
                    var foundRules = await EmailFilingUtilities.MatchCorporateEmailFilingRulesAsync(workflowOutlookItem, RuleScope.Outgoing);
                    foreach (var t in foundRules)
                    {
                        var sr = t.Item1;
                        var saveLoc = t.Item2;
                        // Rules without a save location are skipped.
                        if (saveLoc == null) continue;
                        await FileOutgoingEmailAsync(workflowOutlookItem, saveLoc, DMFUtilities.RulesProvider.CorporateRules, sr.TrackingTag);
                    }
                }
                else if (CanFileUsingPEF())
                {
                    await FileOutgoingEmailWithPEFAsync(item); //Personal email filing
                }
            }
            catch (Exception ex)
            {
                // Failures are traced here and not rethrown.
                DMFUtilities.Trace.WriteError($"{nameof(FileOutgoingEmailWithCEForPEFAsync)}: {ex}");
            }
        }

        /// <summary>
        /// Files a sent email using personal email filing.
        /// </summary>
        public async Task FileOutgoingEmailWithPEFAsync(dynamic item)
        {
            await FileEmailWithPEFAsync(item, false);
        }
    }
}
