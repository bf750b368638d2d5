namespace RallaVik.DMF.PnpCore.Domain.UI
{
    // ReSharper disable once InconsistentNaming
    public enum UIOptionType
    {
        /// <summary>
        /// Action kinds. MenuKeys below use the ADD_ and CREATE_ prefixes.
        /// </summary>
        Add = 1, 
        Create = 2,
        Export = 3,
        // the names the tree commands of 036 give their menu contexts (UIMenuContext); the menu itself comes from UI.xml by key
        Provision, Command, Simple, uiBtn
    }

    // ReSharper disable once InconsistentNaming
    public struct MenuKeys
    {
        /// <summary>
        /// ADD_ keys are named by scope, from library up to web application. CREATE_ keys are named
        /// by the item created.
        /// </summary>
        public const string AddLibraryFeatures = "ADD_LIBRARY_FEATURES";
        public const string AddSiteFeatures = "ADD_SITE_FEATURES";
        public const string AddSiteCollectionFeatures = "ADD_SITECOLLECTION_FEATURES";
        public const string AddWebApplicationFeatures = "ADD_WEBAPPLICATION_FEATURES";

        public const string CreateChannel = "CREATE_CHANNEL";
        public const string CreateDocumentSet = "CREATE_DOCUMENTSET";
        public const string CreateLibrary = "CREATE_LIBRARY";
        public const string CreateSite = "CREATE_SITE";
        public const string CreateSiteCollection = "CREATE_SITECOLLECTION";
        public const string CreateTeam = "CREATE_TEAM";
    }
}
