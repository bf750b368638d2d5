/*
 * Sharing link wrapper that holds its link information.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Sharing
{
    public class Sharinglink : RestObject
    {
        public SharingLinkinfo sharingLinkInfo { get; set; }
    }
}
