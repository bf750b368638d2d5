namespace RallaVik.DMF.ServiceTypes
{
    /// <summary>
    /// The SharePoint server family.
    /// </summary>
    public enum ServerBuildType
    {
        /// <summary>
        /// None is zero and names no server family, so an unset build type differs from every real
        /// one.
        /// </summary>
        None = 0,
        /// <summary>
        /// A server of type SharePoint online
        /// </summary>
        SPOnline = 1,

        /// <summary>
        /// A server of type sharePoint 2007
        /// </summary>
        SP2007 = 2,

        /// <summary>
        /// A server of type sharePoint 2010
        /// </summary>
        SP2010 = 3,

        /// <summary>
        /// A server of type sharePoint 2013
        /// </summary>
        SP2013 = 4,

        /// <summary>
        /// A server of type SharePoint 2016
        /// </summary>
        SP2016 = 5,

        /// <summary>
        /// A server of type SharePoint 2019
        /// </summary>
        SP2019 = 6,

        // The names the local service (023) uses: aliases of the values above, and five build names of another
        // version that no server lookup yields.
        Uninit = None,
        Unknown = None,
        SharePointOnline = SPOnline,
        WSS = SP2007,
        SharePoint2013 = SP2013,
        SharePoint2013_Server = SP2013,
        SharePoint2016 = SP2016,
        SPO2019 = SP2019,
        Classic = 7,
        BigSingle = 8,
        OXWorks = 9,
        UNIFIED = 10,
        UNIFIED_MODERN = 11
    }
}
