/*
 * Kinds of SharePoint object handled, from site columns through list views to features and term
 * sets, numbered 1 to 10.
 */
namespace RallaVik.DMF.PnpCore.Domain.SP
{
    public enum SpType
    {
        SiteColumn = 1,
        SiteList = 2,
        SiteListContentTypeBinding = 3,
        SiteListField = 4,
        SiteListView = 5,
        SiteListViewField = 6,
        SiteContentType = 7,
        SiteContentTypeField = 8,
        SiteCollectionFeature = 9,
        TermSet = 10
    }
}
