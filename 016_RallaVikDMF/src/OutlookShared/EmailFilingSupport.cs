using System;
using System.Collections.Generic;
using System.Linq;
using DMFOutlookCore;
using DMFUtilities;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.Extensibility.PEF;
using RallaVik.DMF.Outlook.Rules;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions;

namespace RallaVik.DMF.OutlookShared
{
    /// <summary>Reports the progress and result of saves on the Outlook backstage.</summary>
    public class BackstageEvents
    {
        public event EventHandler<SaveCompleteEventArgs> FileSaving;
        public event EventHandler<SaveCompleteEventArgs> FileSaved;

        public void OnFileSaving(SaveCompleteEventArgs e) => FileSaving?.Invoke(this, e);

        /// <summary>An error in e is also written to the trace.</summary>
        public void OnFileSaved(SaveCompleteEventArgs e)
        {
            if (!string.IsNullOrEmpty(e?.Error)) Trace.WriteWarning(e.Error);
            FileSaved?.Invoke(this, e);
        }
    }

    /// <summary>The rule sets the personal rules engine runs.</summary>
    public enum RuleType
    {
        IncomingMessage,
        SaveOnSend
    }

    /// <summary>What a rule decides for a mail: suppress filing, let the user choose, or file automatically.</summary>
    public enum SaveLocation
    {
        AutoFile,
        UserChoice,
        Suppress
    }

    /// <summary>A rules or PEF prediction: the decision, filing tag / location, or the destination list URL.</summary>
    public class PredictionResult
    {
        public SaveLocation SaveLocation { get; set; }
        public string FilingTag { get; set; }
        public string FilingLocation { get; set; }
        public string Destination { get; set; }
    }

    public static class RulesManagerFactory
    {
        public static RulesManager GetRulesEngine(IDictionary<string, string> ruleProperties, object restClient) => new RulesManager(ruleProperties);
    }

    /// <summary>
    /// Personal rules engine: the user's rules of the rule type (001's outgoing / incoming workflow rules) run on the mail.
    /// The first matching rule's save path is where the mail is filed, automatically; without a match it is not filed.
    /// The "FilingFolder" property is the filing tag.
    /// </summary>
    public class RulesManager
    {
        private readonly IDictionary<string, string> _ruleProperties;

        public RulesManager(IDictionary<string, string> ruleProperties) => _ruleProperties = ruleProperties ?? new Dictionary<string, string>();

        public PredictionResult Execute(RuleType ruleType, IMailItem mailItem)
        {
            var outgoing = ruleType == RuleType.SaveOnSend;
            var rulesXml = outgoing ? DMFSettings.Current.SaveOnSendRules.Value : DMFSettings.Current.IncomingRules.Value;
            _ruleProperties.TryGetValue("FilingFolder", out var filingTag);
            IMatchedRule matched = null;
            if (!string.IsNullOrWhiteSpace(rulesXml) && mailItem != null)
            {
                IWorkflowRules rules = outgoing ? new OutgoingWorkflowRules() : (IWorkflowRules)new IncomingWorkflowRules();
                var ruleSet = rulesXml.StartsWith("<RuleSet") ? WorkflowHelper.DeserializeRuleSet(rulesXml) : rules.DeserializeWorkflowRules(rulesXml).GetWorkflowRuleset();
                matched = rules.GetMatchedRuleLocation(ruleSet, mailItem, outgoing ? RuleScope.Outgoing : RuleScope.Incoming);
            }

            return new PredictionResult
            {
                SaveLocation = string.IsNullOrEmpty(matched?.SavePath) ? SaveLocation.Suppress : SaveLocation.AutoFile,
                FilingTag = filingTag ?? string.Empty,
                Destination = matched?.SavePath
            };
        }
    }

    /// <summary>The DMF web service's predictive e-mail filing call.</summary>
    public interface IDmfWebServicesV2Extended
    {
        PredictraitResult PredictFiltering(object mailItem, object options, string value, string pefServer);
    }

    /// <summary>
    /// PEF predictions from the tracking server through the local service (IPEFService.GetSuggestedLocations): the
    /// mail's value of one field is asked for; each suggested library is a prediction to file there.
    /// Without a tracking server or a value there is nothing to ask, and no prediction.
    /// </summary>
    public class LocalServicePredictions : IDmfWebServicesV2Extended
    {
        public PredictraitResult PredictFiltering(object mailItem, object options, string value, string pefServer)
        {
            var resultSet = new PredictraitResultSet();
            var result = new PredictraitResult { ServiceTypeName = nameof(ServiceProxy.ServiceClient.PEFService) };
            result.PredictraitResults.Add(resultSet);
            if (string.IsNullOrEmpty(pefServer) || string.IsNullOrEmpty(value)) return result;

            var item = mailItem as WorkflowOutlookItem;
            var request = new System.Xml.Linq.XElement("Fields",
                new System.Xml.Linq.XElement("Field", new System.Xml.Linq.XAttribute("EntryId", item?.EntryID ?? string.Empty), new System.Xml.Linq.XAttribute("Value", value)));
            var reply = string.Empty;
            ServiceProxy.ServiceClient.PEFService.RunOnChannel(proxy => reply = proxy.GetSuggestedLocations(pefServer, request.ToString()));
            if (string.IsNullOrEmpty(reply)) return result;

            foreach (var field in System.Xml.Linq.XDocument.Parse(reply).Descendants("Field"))
            {
                var url = (string)field.Attribute("ListFullUrl");
                if (!string.IsNullOrEmpty(url))
                    resultSet.PredictionResults.Add(new PredictionSuggestion { PredictionResult = new PredictionResult { SaveLocation = SaveLocation.AutoFile, Destination = url } });
            }

            return result;
        }
    }

    /// <summary>PEF predictions for one field: result sets of suggestions, and the service type they came from.</summary>
    public class PredictraitResult
    {
        public string ServiceTypeName { get; set; }
        public IList<PredictraitResultSet> PredictraitResults { get; set; } = new List<PredictraitResultSet>();
    }

    public class PredictraitResultSet
    {
        public IList<PredictionSuggestion> PredictionResults { get; set; } = new List<PredictionSuggestion>();
    }

    public class PredictionSuggestion
    {
        public PredictionResult PredictionResult { get; set; }
    }

    internal static class SaveUIHelper
    {
        public static void ReportWarning(string message)
        {
            Trace.WriteWarning(message);
            DMFMessageBox.ShowOk(message, System.Windows.Forms.MessageBoxIcon.Warning);
        }
    }

    /// <summary>
    /// Mails filed by rules in this Outlook session: a permanent id counts as saved from the first time a
    /// job files it, so the same mail is not filed twice.
    /// </summary>
    internal static class OutlookItemRepository
    {
        private static readonly HashSet<string> s_savedIds = new HashSet<string>();

        public static bool IsEmailSaved(string permanentId)
        {
            lock (s_savedIds)
            {
                return !string.IsNullOrEmpty(permanentId) && !s_savedIds.Add(permanentId);
            }
        }
    }

    /// <summary>The legacy save dialog's category data.</summary>
    internal static class CategoriesDataProvider
    {
        public const string OwningApplicationKey = "RallaVik.DMF.EmailFiling.Categories";
    }

    /// <summary>The SharePoint servers the local service knows.</summary>
    internal class ServerRepository
    {
        public static ServerRepository Current { get; } = new ServerRepository();

        public IEnumerable<Server> AllServers => ServerCollection.Current.GetServers();

        public Server FindServerByUrl(string url) => ServerCollection.Current[url];
    }

    internal static class FilingExtensions
    {
        /// <summary>Stores a value for the items under key (AdditionalFields).</summary>
        public static void SetItemProperty(this IOutlookItems outlookItems, string key, string value)
        {
            if (outlookItems.AdditionalFields == null) outlookItems.AdditionalFields = new Dictionary<string, string>();
            outlookItems.AdditionalFields[key] = value;
        }

        /// <summary>The list's default metadata on this server; none known, so no tag-list entry is made.</summary>
        public static IDictionary<string, string> GetMetadataElements(this Server server, string listName) => null;
    }

    /// <summary>Item data of a mail filed by rules: given properties, subject and entry id from the mail.</summary>
    internal class OutlookData : NormalOutlookData
    {
        public OutlookData(IEmailProperties properties, WorkflowOutlookItem item) : base(properties)
        {
            EntryId = item.EntryID;
            Subject = item.Subject;
        }
    }

    /// <summary>E-mail properties holding only the given values.</summary>
    internal class OutlookProperties : IEmailProperties
    {
        public OutlookProperties(IDictionary<string, string> values) => Values = new Dictionary<string, string>(values);

        public int AttachCount { get; set; }
        public string Bcc { get; set; }
        public string BccAddress { get; set; }
        public string Cc { get; set; }
        public string CcAddress { get; set; }
        public string ConversationId { get; set; }
        public string Conversationtopic { get; set; }
        public string Filename { get; set; }
        public string FirstCreated { get; set; }
        public string From { get; set; }
        public string FromAddress { get; set; }
        public string Importance { get; set; }
        public string Itemindex { get; set; }
        public string OriginalAuthor { get; set; }
        public string OriginalCreated { get; set; }
        public string OriginalModified { get; set; }
        public System.Xml.XmlNode PropData { get; set; }
        public string ReceivedTime { get; set; }
        public string Sensitivity { get; set; }
        public string Senton { get; set; }
        public string TextSample { get; set; }
        public string Title { get; set; }
        public string To { get; set; }
        public string ToAddress { get; set; }
        public IDictionary<string, string> Values { get; set; }
        public string EmailProp_EntryId { get; set; }
        public string EmailProp_FormattedFilename { get; set; }
        public bool IsSupportedType { get; set; }
        public bool IsMessage { get; set; }
        public string EmailProp_Subject { get; set; }
        public string Body { get; set; }
    }

    /// <summary>The messages filing by rules shows.</summary>
    internal static class Resources
    {
        public const string CancelledByRule = "Filing was cancelled by a rule.";
        public const string PEF_NoFilingResults = "Predictive e-mail filing found no location for this e-mail.";
        public const string AlreadyFiled = "This e-mail has already been filed.";
        public const string CannotFileActiveEmailScan = "The e-mail cannot be filed while it is being scanned for viruses. Try again later.";
    }
}
