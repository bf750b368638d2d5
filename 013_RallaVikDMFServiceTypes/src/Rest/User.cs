namespace RallaVik.DMF.ServiceTypes.Rest
{
    /// <summary>
    /// A site user as _api/web/currentuser and _api/web/SiteUsers return it.
    /// </summary>
    public class User : RestObject
    {
        public int Id { get; set; }
        public string LoginName { get; set; }
        public string Title { get; set; }
        public string Email { get; set; }
        public string UserPrincipalName { get; set; }
    }
}
