/*
 * Upper-case string codes naming each kind of provisioning component, held in a struct used only
 * for constants. Several codes differ from their member names: DeleteSiteLists is DELETELISTS,
 * FindSiteLists is FINDLISTS, SiteLists is LISTS and SiteContentTypes is CONTENTTYPES. The list
 * and content type settings also drop the SITE prefix, so compare against the value, not the name.
 * The 23 values are all distinct.
 */
using System;

namespace RallaVik.DMF.PnpCore.Domain.Components
{
    // ReSharper disable once InconsistentNaming
    public struct ComponentTypes
    {
        public const String AddColumns = "ADDCOLUMNS";
        public const String CalculatedColumns = "CALCULATEDCOLUMNS";
        public const String ColumnDefaultValues = "COLUMNDEFAULTVALUES";
        public const String Channels = "CHANNELS";
        public const String DeleteContentTypes = "DELETECONTENTTYPES";
        public const String DeleteSiteLists = "DELETELISTS";
        public const String DeleteViews = "DELETEVIEWS";
        public const String FindSiteLists = "FINDLISTS";
        public const String HideColumns = "HIDECOLUMNS";
        public const String RequiredColumns = "REQUIREDCOLUMNS";
        public const String SearchConfigurations = "SEARCHCONFIGURATIONS";
        public const String Sites = "SITES";
        public const String SiteCollections = "SITECOLLECTIONS";
        public const String SiteColumns = "SITECOLUMNS";
        public const String SiteContentTypeAdditionalSettings = "CONTENTTYPEADDITIONALSETTINGS";
        public const String SiteContentTypes = "CONTENTTYPES";
        public const String SiteCollectionFeatures = "SITECOLLECTIONFEATURES";
        public const String SiteListAdditionalSettings = "LISTADDITIONALSETTINGS";
        public const String SiteListContents = "LISTCONTENTS";
        public const String SiteListItems = "LISTITEMS";
        public const String SiteLists = "LISTS";
        public const String Teams = "TEAMS";
        public const String TermSets = "TERMSETS";
    }
}
