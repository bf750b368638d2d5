/*
 * Holds the twenty-six configuration file paths the program reads, one per kind of provisioning
 * data, as strings that are fixed once the object is built. Every property has a private setter
 * and the single constructor assigns all of them, so an instance never changes after construction
 * and no path can be set on its own later. No value is checked here: null, empty or missing paths
 * are stored exactly as given and only fail wherever that path is later opened.
 */
namespace RallaVik.DMF.PnpCore.Domain.Data
{
    public class FilePathData
    {
        /// <summary>
        /// Each property receives the constructor parameter whose name matches it apart from the
        /// first letter's case; the pairing is made by the assignments below, not by position.
        /// </summary>
        public string Packages_FilePath { get; private set; }
        public string DeleteSiteLists_FilePath { get; private set; }
        public string FindSiteList_FilePath { get; private set; }
        public string SiteCollections_FilePath { get; private set; }
        public string SiteContentTypes_AdditionalSettings_FilePath { get; private set; }
        public string SiteListContents_FilePath { get; private set; }
        public string SiteListItems_FilePath { get; private set; }
        public string SiteLists_AdditionalSettings_FilePath { get; private set; }
        public string SiteLists_CalculatedColumns_FilePath { get; private set; }
        public string SiteLists_ColumnDefaultValues_FilePath { get; private set; }
        public string SiteLists_ContentTypes_AddColumns_FilePath { get; private set; }
        /// <summary>
        /// This property and the next are spelled CotentTypes, while their constructor parameters
        /// are spelled ContentTypes, so a text search for one spelling will not find the other.
        /// </summary>
        public string SiteLists_CotentTypes_HideColumns_FilePath { get; private set; }
        public string SiteLists_CotentTypes_RequiredColumns_FilePath { get; private set; }
        public string SiteLists_DeleteContentTypes_FilePath { get; private set; }
        public string SiteLists_DeleteViews_FilePath { get; private set; }
        public string Sites_FilePath { get; private set; }
        public string Teams_FilePath { get; private set; }
        public string Channels_FilePath { get; private set; }
        public string SiteColumns_FilePath { get; private set; }
        public string SiteContentTypes_FilePath { get; private set; }
        public string SiteCollectionFeatures_FilePath { get; private set; }
        public string SiteLists_FilePath { get; private set; }
        public string TermSets_FilePath { get; private set; }
        public string RuleUI_FilePath { get; private set; }
        public string UI_FilePath { get; private set; }
        public string SearchConfigurations_FilePath { get; private set; }


        /// <summary>
        /// All parameters are strings, so passing two paths in swapped order still compiles and
        /// just stores each under the wrong property; named arguments or this exact order keep them
        /// straight.
        /// </summary>
        public FilePathData
        (
         string packages_FilePath,
         string deleteSiteLists_FilePath,
         string findSiteList_FilePath,
         string siteCollections_FilePath,
         string siteContentTypes_AdditionalSettings_FilePath,
         string siteListContents_FilePath,
         string siteListItems_FilePath,
         string siteLists_AdditionalSettings_FilePath,
         string siteLists_CalculatedColumns_FilePath,
         string siteLists_ColumnDefaultValues_FilePath,
         string siteLists_ContentTypes_AddColumns_FilePath,
         string siteLists_ContentTypes_HideColumns_FilePath,
         string siteLists_ContentTypes_RequiredColumns_FilePath,
         string siteLists_DeleteContentTypes_FilePath,
         string siteLists_DeleteViews_FilePath,
         string sites_FilePath,
         string teams_FilePath,
         string channels_FilePath,
         string siteColumns_FilePath,
         string siteContentTypes_FilePath,
         string siteCollectionFeatures_FilePath,
         string siteLists_FilePath,
         string termSets_FilePath,
         string ruleUI_FilePath,
         string ui_FilePath,
         string searchConfigurations_FilePath
        )
        {
            // Assignments follow the parameter order one to one; a new path needs a property, a
            // parameter and an assignment here, or its property stays null.
            Packages_FilePath = packages_FilePath;
            DeleteSiteLists_FilePath = deleteSiteLists_FilePath;
            FindSiteList_FilePath = findSiteList_FilePath;
            SiteCollections_FilePath = siteCollections_FilePath;
            SiteContentTypes_AdditionalSettings_FilePath = siteContentTypes_AdditionalSettings_FilePath;
            SiteListContents_FilePath = siteListContents_FilePath;
            SiteListItems_FilePath = siteListItems_FilePath;
            SiteLists_AdditionalSettings_FilePath = siteLists_AdditionalSettings_FilePath;
            SiteLists_CalculatedColumns_FilePath = siteLists_CalculatedColumns_FilePath;
            SiteLists_ColumnDefaultValues_FilePath = siteLists_ColumnDefaultValues_FilePath;
            SiteLists_ContentTypes_AddColumns_FilePath = siteLists_ContentTypes_AddColumns_FilePath;
            // These two lines are where the ContentTypes parameters land in the CotentTypes
            // properties.
            SiteLists_CotentTypes_HideColumns_FilePath = siteLists_ContentTypes_HideColumns_FilePath;
            SiteLists_CotentTypes_RequiredColumns_FilePath = siteLists_ContentTypes_RequiredColumns_FilePath;
            SiteLists_DeleteContentTypes_FilePath = siteLists_DeleteContentTypes_FilePath;
            SiteLists_DeleteViews_FilePath = siteLists_DeleteViews_FilePath;
            Sites_FilePath = sites_FilePath;
            Teams_FilePath = teams_FilePath;
            Channels_FilePath = channels_FilePath;
            SiteColumns_FilePath = siteColumns_FilePath;
            SiteContentTypes_FilePath = siteContentTypes_FilePath;
            SiteCollectionFeatures_FilePath = siteCollectionFeatures_FilePath;
            SiteLists_FilePath = siteLists_FilePath;
            TermSets_FilePath = termSets_FilePath;
            RuleUI_FilePath = ruleUI_FilePath;
            UI_FilePath = ui_FilePath;
            SearchConfigurations_FilePath = searchConfigurations_FilePath;
        }
    }
}
