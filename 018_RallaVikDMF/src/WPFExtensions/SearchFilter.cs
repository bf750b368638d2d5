using System;
using System.Security.Permissions;
using RallaVik.DMF.WPFExtensions.Search;
using DMFUtilities;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// used in context of a DMF search
    /// </summary>
    /// <remarks>
    /// serializable - used in context of advanced saved searches
    /// based on generated C# objects in DMF/ServiceProxy
    /// </remarks>
    [Serializable()]
    public class SearchFilter : ItemFilter
    {
        public string PageInfo { get; set; }
        /// <summary>
        /// Because the class is serializable for saved searches, the mask type must serialize too
        /// for a saved search to round-trip.
        /// </summary>
        public SearchMask Mask { get; set; }  //holds the search criteria used in the main window

        /// <summary>
        /// Mask is stored as given, with no null check. Page size and web app URL are set on the
        /// inherited members.
        /// </summary>
        public SearchFilter(SearchMask mask, int pagesize, string webappurl)
        {
            Mask = mask;
            PageSize = pagesize;
            WebAppUrl = webappurl;
        }

        /// <summary>
        /// not currently used
        /// </summary>
        public bool SortAscending { get; set; }

        public string OrderBy { get; set; }
    }
}
