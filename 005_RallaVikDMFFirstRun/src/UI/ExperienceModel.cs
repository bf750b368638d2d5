/*
 * Holds the wizard's bindable state: the telemetry choice, the discovery info for the user, and
 * flags that decide whether sample content can and should be provisioned. The telemetry choice is
 * written to per-user options on every set. Each setter raises PropertyChanged through ModelBase.
 */
namespace RallaVik.DMF.FirstRun.UI
{
    public class ExperienceModel : ModelBase
    {
        /// <summary>
        /// Assigning through the property writes the effective value back to the user key and
        /// raises PropertyChanged. That value may come from the policy key.
        /// </summary>
        public ExperienceModel()
        {
            SendTelemetry = UserOptions.SendTelemetry;
        }

        private bool _sendTelemetry;

        public Extensibility.ServerDiscovery.IDiscoveryInfo DiscoveryInfo { get; set; }

        public bool SendTelemetry
        {
            get { return _sendTelemetry; }
            set
            {
                _sendTelemetry = value;
                UserOptions.SendTelemetry = value;
                OnPropertyChanged(nameof(SendTelemetry));
            }
        }

        private bool _sampleContentExists;
        public bool SampleContentExists
        {
            get { return _sampleContentExists; }
            set
            {
                _sampleContentExists = value;
                OnPropertyChanged(nameof(SampleContentExists));
            }
        }

        private bool _provisionSampleContent;
        public bool ProvisionSampleContent
        {
            get { return _provisionSampleContent; }
            set
            {
                _provisionSampleContent = value;
                OnPropertyChanged(nameof(ProvisionSampleContent));
            }
        }

        /// <summary>
        /// True only for a Toy tenant with both site URIs known and no existing sample content.
        /// DiscoveryInfo must be set before this is read, and the property raises no change notice
        /// of its own.
        /// </summary>
        public bool CanProvisionSampleContent
        {
            get
            {
                return DiscoveryInfo.TenantType == Extensibility.ServerDiscovery.TenantType.Toy &&
                       DiscoveryInfo.MySiteHostUri != null &&
                       DiscoveryInfo.PersonalUri != null &&
                       SampleContentExists == false;
            }
        }
    }
}
