/*
 * Groups content class names as string constants; being const, their values are built into each
 * caller, so changing one means rebuilding those callers.
 */
namespace RallaVik.SharePoint.Types
{
    // https://msdn.microsoft.com/en-AU/library/office/jj163974.aspx
    
    public static class ContentClasses
    {
        public const string Site = "STS_Site";
        public const string Web = "STS_Web";
        public const string DocumentLibrary = "STS_List_DocumentLibrary";
        /// <summary>
        /// The asterisk makes this a pattern over names rather than one exact class.
        /// </summary>
        public const string AllLists = "STS_List_*";
        public const string HubSites = "HubSites";
    }
}
