namespace RallaVik.DMF.WPFExtensions.Windows.Sharing
{
    /// <summary>SharePoint's SharingLinkKind numbers, as SharingLink.LinkKind carries them.</summary>
    public static class SharingLinkKind
    {
        public const int Direct = 1;
        public const int OrganizationView = 2;
        public const int OrganizationEdit = 3;
        public const int AnonymousView = 4;
        public const int AnonymousEdit = 5;
    }
}
