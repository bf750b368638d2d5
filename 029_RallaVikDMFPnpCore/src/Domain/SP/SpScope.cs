namespace RallaVik.DMF.PnpCore.Domain.SP
{
    public enum SpScope
    {
        /// <summary>
        /// Numbered from Tenant 1 down to File 8, so 0 is not a member.
        /// </summary>
        Tenant = 1,
        WebApplication = 2,
        SiteCollection = 3,
        Site = 4,
        SiteList = 5,
        DocumentSet = 6,
        Folder = 7,
        File = 8,
        SubSite = 9,
        // the names the tree commands of 036 give their menu contexts (UIMenuContext); the menu itself comes from UI.xml by key
        Web, List, Library, SCOPE_LIBRARY, SCOPE_SITECOLLECTION
    }
}
