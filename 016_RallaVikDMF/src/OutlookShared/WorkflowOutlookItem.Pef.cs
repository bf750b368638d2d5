using System.Linq;
using RallaVik.DMF.Extensibility.PEF;

namespace RallaVik.DMF.OutlookShared
{
    /// <summary>The values predictive e-mail filing (EmailFilingJob) asks about a mail.</summary>
    public partial class WorkflowOutlookItem
    {
        /// <summary>Sender, To and CC display names, "; "-separated, empty parts left out.</summary>
        public string DisplayNames => string.Join("; ", new[] { SenderName, To, CC }.Where(n => !string.IsNullOrEmpty(n)));

        public string GetValue(PredictiveEmailFilingCondition field)
        {
            switch (field)
            {
                case PredictiveEmailFilingCondition.To: return To;
                case PredictiveEmailFilingCondition.From: return SenderEmailAddress;
                case PredictiveEmailFilingCondition.ConversationId: return (string)getProperty("ConversationID");
                case PredictiveEmailFilingCondition.DisplayNames: return DisplayNames;
                default: return null;
            }
        }

        /// <summary>The id the job records filed mails under: the item's entry id.</summary>
        public string getPermanentID() => EntryID;
    }
}
