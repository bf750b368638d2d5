/*
 * Retention label data in two forms. RetentionLabels is a Results collection of RetentionLabel
 * read through ResultsConverter. RetentionLabelSetInfo is a compact tag-and-flags object whose
 * ToString produces a JSON body.
 */
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest
{
    [JsonConverter(typeof(ResultsConverter<RetentionLabels, RetentionLabel>))]
    public class RetentionLabels : Results<RetentionLabel>
    {
    }

    public class RetentionLabel
    {
        public bool AcceptMessagesOnlyFromSendersOrMembers { get; set; }
        /// <summary>
        /// Members typed object keep whatever value the payload holds, including null, without a
        /// fixed type.
        /// </summary>
        public object AccessType { get; set; }
        public object AllowAccessFromUnmanagedDevice { get; set; }
        public bool AutoDelete { get; set; }
        public bool BlockDelete { get; set; }
        public bool BlockEdit { get; set; }
        public int ComplianceFlags { get; set; }
        public bool ContainsSiteLabel { get; set; }
        public string DisplayName { get; set; }
        public object EncryptionRMSTemplateId { get; set; }
        public bool HasRetentionAction { get; set; }
        public bool IsEventTag { get; set; }
        public object MultiStageReviewerEmail { get; set; }
        public object Notes { get; set; }
        public bool RequireSenderAuthenticationEnabled { get; set; }
        public object ReviewerEmail { get; set; }
        public object SharingCapabilities { get; set; }
        public bool SuperLock { get; set; }
        public int TagDuration { get; set; }
        public string TagId { get; set; }
        public string TagName { get; set; }
        public string TagRetentionBasedOn { get; set; }
        public bool UnlockedAsDefault { get; set; }
    }

    public class RetentionLabelSetInfo
    {
        /// <summary>
        /// Property names are lower camel case as written, because they are serialized unchanged.
        /// </summary>
        public string complianceTag { get; set; }
        public bool isTagPolicyHold { get; set; }
        public bool isTagPolicyRecord { get; set; }
        public bool isEventBasedTag { get; set; }
        public bool isTagSuperLock { get; set; }
        public bool isUnlockedAsDefault { get; set; }

        /// <summary>
        /// A null complianceTag is omitted, but each bool is always written; e.g. tag X with all
        /// flags false gives {"complianceTag":"X","isTagPolicyHold":false,...} with the five flags
        /// in declaration order.
        /// </summary>
        public override string ToString()
        {
            var settings = new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore
            };
            return JsonConvert.SerializeObject(this, Formatting.None, settings);
        }
    }
}
