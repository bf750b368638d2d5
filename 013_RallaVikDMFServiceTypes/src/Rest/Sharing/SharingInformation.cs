namespace RallaVik.DMF.ServiceTypes.Rest.Sharing
{
    using Newtonsoft.Json;

    /// <summary>
    /// An item's GetSharingInformation reply: which links the user may make there.
    /// </summary>
    public class SharingInformation : RestObject
    {
        public string tenantDisplayName { get; set; }
        public PickerSettings pickerSettings { get; set; }
        public Sharingabilities sharingAbilities { get; set; }
        public int defaultShareLinkPermission { get; set; }
        public int defaultLinkKind { get; set; }

        /// <summary>The reply as the local service hands it to its clients.</summary>
        [JsonIgnore]
        public SharingCapabilities SharingCapabilities => new SharingCapabilities
        {
            TenantDisplayName = tenantDisplayName,
            PickerSettings = pickerSettings,
            AnonymousLinkAbilities = ToAbilities(sharingAbilities?.anonymousLinkAbilities),
            PeopleSharingLinkAbilities = ToAbilities(sharingAbilities?.peopleSharingLinkAbilities),
            OrganizationLinkAbilities = ToAbilities(sharingAbilities?.organizationLinkAbilities),
            DefaultShareLinkPermission = (SharingPermissionType)defaultShareLinkPermission,
            DefaultLinkKind = (SharingLinkType)defaultLinkKind
        };

        private static SharingAbilities ToAbilities(Linkabilities abilities) => abilities == null ? null : new SharingAbilities
        {
            CanGetEditLink = abilities.canGetEditLink?.enabled == true,
            CanGetReadLink = abilities.canGetReadLink?.enabled == true,
            IsLinkExpirationEnabled = abilities.linkExpiration?.enabled == true
        };
    }
}
