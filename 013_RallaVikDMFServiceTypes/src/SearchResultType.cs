namespace RallaVik.DMF.ServiceTypes
{
    public enum SearchResultType
    {
        /// <summary>
        /// Unknown is zero, so an unset result type reads as Unknown.
        /// </summary>
        Unknown = 0,
        SiteCollection = 1,
        Web = 2,
        Library = 3,
        Folder = 4,
        DocumentSet = 5,
        TeamSite = 6,
        PersonalSite = 7,
        // the kinds the local service's tree search (023 TreeSearch) tells apart
        File = 8,
        DocumentSetFolder = 9,
        Email = 10,
        List = 11,
        Channel = 12,
        MySiteFolder = 13,
        Site = 14,
    }
}
