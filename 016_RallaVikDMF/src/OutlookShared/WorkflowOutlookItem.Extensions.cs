/*
 * Adds a location, a web app URL and a metadata dictionary to the workflow item, along with a
 * lookup of the filing tags found in its subject. Both constructors start DefaultMetadata empty,
 * so callers can add to it without a null check.
 */
namespace RallaVik.DMF.OutlookShared
{
    using System.Collections.Generic;

    using Microsoft.Office.Interop.Outlook;

    using DMFUtilities;

    using Newtonsoft.Json.Linq;

	using Extensibility.Outlook;

    public partial class WorkflowOutlookItem : OutlookItem, IWorkflowRuleItem, IMailItem
    {
        public string Location { get; set; }
        public string WebAppUrl { get; set; }
        public IDictionary<string, string> DefaultMetadata { get; set; }
        public WorkflowOutlookItem(object outlookItem, string storeID) : base(outlookItem, storeID)
        {
            this.DefaultMetadata = new Dictionary<string, string>();
        }

        public WorkflowOutlookItem(object outlookItem) : base(outlookItem)
        {
            this.DefaultMetadata = new Dictionary<string, string>();
        }

        /// <summary>
        /// The corporate filing tags in the subject, each with the location its rule files to and its
        /// name from the recently used tags (Show tag location).
        /// </summary>
        public async System.Threading.Tasks.Task<IList<Outlook.Rules.Model.EmailFilingTag>> GetMostRecentTagsWithLocations()
        {
            // Keeps only rules whose tracking tag is non-empty and appears in the subject.
            // Example: a subject that contains a rule's tag which is not among the recent tags
            // yields that tag with an empty name.
            var tags = new List<Outlook.Rules.Model.EmailFilingTag>();
            foreach (var (rule, location) in await EmailFilingUtilities.MatchCorporateEmailFilingRulesAsync(this, RuleScope.Both))
            {
                if (string.IsNullOrEmpty(rule.TrackingTag) || Subject?.Contains(rule.TrackingTag) != true) continue;
                var name = DMFSettings.Current.RecentTags.Value.Find(t => t.Tag == rule.TrackingTag)?.Name ?? string.Empty;
                tags.Add(new Outlook.Rules.Model.EmailFilingTag(location.Path, rule.TrackingTag, name));
            }

            return tags;
        }

        protected override object getProperty(string propertyName)
        {
            // Looks up the named property on itemType and reads it from item; a missing property
            // or a null value returns an empty string instead of null.
            return this.itemType.GetProperty(propertyName)?.GetValue(this.item, null) ?? string.Empty;
        }
    }
}
