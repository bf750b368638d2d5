namespace RallaVik.DMF.ServiceTypes.Rest.Sharing
{
    /// <summary>
    /// The details of one sharing link; LinkKind is SharePoint's SharingLinkKind number.
    /// </summary>
    public class SharingLinkinfo : RestObject
    {
        public string Url { get; set; }
        public string ShareId { get; set; }
        public int LinkKind { get; set; }
        public bool IsEditLink { get; set; }
        public bool IsReviewLink { get; set; }
        public bool BlocksDownload { get; set; }
        public bool AllowsAnonymousAccess { get; set; }
        public bool RestrictedShareMembership { get; set; }
        public string Expiration { get; set; }
    }
}
