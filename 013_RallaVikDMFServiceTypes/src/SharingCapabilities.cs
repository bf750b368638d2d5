using System.Runtime.Serialization;

namespace RallaVik.DMF.ServiceTypes
{
    /// <summary>
    /// What the tenant lets the user do when creating a sharing link for an item.
    /// </summary>
    [DataContract]
    public class SharingCapabilities
    {
        [DataMember] public string TenantDisplayName { get; set; }
        [DataMember] public PickerSettings PickerSettings { get; set; }
        [DataMember] public SharingAbilities AnonymousLinkAbilities { get; set; }
        [DataMember] public SharingAbilities PeopleSharingLinkAbilities { get; set; }
        [DataMember] public SharingAbilities OrganizationLinkAbilities { get; set; }
        [DataMember] public SharingPermissionType DefaultShareLinkPermission { get; set; }
        [DataMember] public SharingLinkType DefaultLinkKind { get; set; }
    }

    [DataContract]
    public class SharingAbilities
    {
        [DataMember] public bool CanGetEditLink { get; set; }
        [DataMember] public bool CanGetReadLink { get; set; }
        [DataMember] public bool IsLinkExpirationEnabled { get; set; }
    }

    [DataContract]
    public class PickerSettings
    {
        [DataMember] public bool AllowEmailAddresses { get; set; }
    }

    public enum SharingPermissionType
    {
        None, View, Edit, Review, FormEdit
    }

    /// <summary>
    /// The tenant's default link scope.
    /// </summary>
    public enum SharingLinkType
    {
        None, Direct, Organization, Anonymous, BlockDownload
    }
}
