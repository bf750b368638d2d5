/*
 * Share-link payload whose sharingLinkInfo reads and writes Sharelink's value, so Sharelink must
 * not be set to null.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Sharing
{
    public class ShareLinkData : RestObject
    {
        public Sharinglink Sharelink { get; set; } = new Sharinglink();

        public SharingLinkinfo sharingLinkInfo {
            get => Sharelink.sharingLinkInfo;
            set => Sharelink.sharingLinkInfo = value;
        }
    }
}
