/*
 * Files an incoming Outlook email either through CEF rules or, when that route is unavailable,
 * through PEF. On the CEF route, the item is filed once for each matched rule that has a save
 * location.
 */
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.OutlookCore;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Utilities;
using Newtonsoft.Json;
using Outlook = Microsoft.Office.Interop.Outlook;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Runtime.Caching;
using System.Net.NetworkInformation;
using System.Threading.Tasks;
using System.Xml.Schema;
using System.Security.Cryptography;

namespace RallaVik.DMF.OutlookShared
{
    public partial class EmailFilingJob
    {
        public async Task FileIncomingEmailWithCEFOrPEFAsync(dynamic item)
        {
            try
            {
                // CEF is used only when the item class is valid and CEF filing is allowed.
                // Otherwise PEF is tried, even for an item whose class is invalid.
                if (this.HasValidItemClass(item) && this.CanFileUsingCEF())
                {
                    WorkflowOutlookItem workflowOutlookItem = new WorkflowOutlookItem(item);
                    // Rules are matched with the incoming scope, and each result pairs a matched
                    // rule with its save location.
                    IList<(RallaVik.DMF.Extensibility.Outlook.IMatchedRule, RuleSaveLocation)> matchedRuleSaveLocations = await EmailFilingUtilities.MatchCorporateEmailFilingRulesAsync(workflowOutlookItem, RuleScope.Incoming);
                    foreach ((RallaVik.DMF.Extensibility.Outlook.IMatchedRule matchedRule, RuleSaveLocation saveLocation) in matchedRuleSaveLocations)
                    {
                        // Matches without a save location are skipped. Filings are awaited one
                        // after another, and each carries its rule's tracking tag.
                        if (saveLocation != null)
                            await this.FileIncomingEmailAsync(workflowOutlookItem, saveLocation, DMFUtilities.RulesProvider.CorporateEmailFiling, matchedRule.TrackingTag);
                    }
                }
                else
                {
                    // When PEF is also disallowed, the item is left unfiled and nothing is
                    // reported.
                    if (!this.CanFileUsingPEF())
                        return;
                    await this.FileIncomingEmailWithPEFAsync(item);
                }
            }
            catch (Exception ex)
            {
                // Errors are traced rather than rethrown, so the returned task still completes
                // normally. A failure partway through the loop means later rules are not filed.
                DMFUtilities.Trace.WriteError(string.Format("{0}: {1}", nameof(FileIncomingEmailWithCEFOrPEFAsync), ex));
            }
        }

        public async Task FileIncomingEmailWithPEFAsync(dynamic item)
        {
            await this.FileEmailWithPEFAsync(item, true);
        }
    }
}
