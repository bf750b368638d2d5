// DMF LocalService

using System;
using System.ServiceModel;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.SharePoint.WebServices.Core.SocialData;

namespace RallaVik.DMF.LocalService.Service
{
    /// <summary>
    /// One shared instance handles all calls concurrently. Every operation creates its own social
    /// data client for url, so no client is shared between calls.
    /// </summary>
    [ServiceBehavior(InstanceContextMode=InstanceContextMode.Single, IncludeExceptionDetailInFaults=true, UseSynchronizationContext=false, ConcurrencyMode=ConcurrencyMode.Multiple, Namespace="http://rallavik.com.au/localservices")]

    public class SocialDataService : ISocialDataService
    {
        /// <summary>
        /// This is the only instance, because the constructor is private.
        /// </summary>
        public static SocialDataService Current { get; }

        static SocialDataService()
        {
            Current = new SocialDataService();
        }

        private SocialDataService()
        {
        }

        /// <summary>
        /// Performs no work and never throws.
        /// </summary>
        public void CheckReady()
        {
            return;
        }

        #region ISocialDataService Members

        /// <summary>
        /// The same url both selects the server for the client and is passed as the item to look
        /// up.
        /// </summary>
        public SocialRatingAverageDetail GetRatingAverageOnUrl(string url)
        {
            RallaVik.SharePoint.WebServices.Core.SocialDataService socialService = new RallaVik.SharePoint.WebServices.DMF.SocialDataService(url);
            return socialService.GetRatingAverageOnUrl(url);
        }

        public SocialRatingDetail GetRatingOfUserOnUrl(string accountname, string url)
        {
            RallaVik.SharePoint.WebServices.Core.SocialDataService socialService = new RallaVik.SharePoint.WebServices.DMF.SocialDataService(url);
            return socialService.GetRatingOfUserOnUrl(accountname, url);
        }

        /// <summary>
        /// Takes url before accountname, the reverse of GetRatingOfUserOnUrl, and here url only
        /// picks the server.
        /// </summary>
        public SocialRatingDetail[] GetRatingsOfUser(string url, string accountname)
        {
            RallaVik.SharePoint.WebServices.Core.SocialDataService socialService = new RallaVik.SharePoint.WebServices.DMF.SocialDataService(url);
            return socialService.GetRatingsOfUser(accountname);
        }

        /// <summary>
        /// Returns the DateTime the client reports for the rating; analysisDataEntry is passed
        /// through as given.
        /// </summary>
        public DateTime SetRating(string url, int rating, string title, FeedbackData analysisDataEntry)
        {
            RallaVik.SharePoint.WebServices.Core.SocialDataService socialService = new RallaVik.SharePoint.WebServices.DMF.SocialDataService(url);
            return socialService.SetRating(url, rating, title, analysisDataEntry);
        }
        #endregion
    }
}
