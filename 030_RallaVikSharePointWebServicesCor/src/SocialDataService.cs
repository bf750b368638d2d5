/*
 * Exposes four operations of the social data web service (rating averages, per-user ratings and
 * setting a rating) as typed methods. Each forwards its arguments to the generated proxy through
 * the base class's invokeWebMethod and casts the returned object to the proxy's result type.
 */
using RallaVik.SharePoint.WebServices.Core.SocialData;

namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// The wrapper class shares its name with the proxy type in the SocialData namespace, so the
    /// proxy is always written with its full namespace to tell the two apart.
    /// </summary>
    public class SocialDataService : mvSPwebService<RallaVik.SharePoint.WebServices.Core.SocialData.SocialDataService>
    {
        public SocialDataService(string serverPath)
            : base(serverPath)
        {
            this.serviceRelPath = "/_vti_bin/SocialDataService.asmx";
        }
        public SocialDataService(string serverPath, bool isWebpath)
            : base(serverPath, isWebpath)
        {
            this.serviceRelPath = "/_vti_bin/SocialDataService.asmx";
        }

        /// <summary>
        /// A typed alias for the base class's service instance. Every call goes through this proxy.
        /// </summary>
        private RallaVik.SharePoint.WebServices.Core.SocialData.SocialDataService socialDataService => service;

        public SocialRatingAverageDetail GetRatingAverageOnUrl(string url)
        {
            return (SocialRatingAverageDetail)invokeWebMethod(() => socialDataService.GetRatingAverageOnUrl(url));
        }

        public SocialRatingDetail GetRatingOfUserOnUrl(string accountname, string url)
        {
            return (SocialRatingDetail)invokeWebMethod(() => socialDataService.GetRatingOfUserOnUrl(accountname, url));
        }

        public SocialRatingDetail[] GetRatingsOfUser(string accountname)
        {
            return (SocialRatingDetail[])invokeWebMethod(() => socialDataService.GetRatingsOfUser(accountname));
        }

        public System.DateTime SetRating(string url, int rating, string title, FeedbackData analysisDataEntry)
        {
            // The object result is unboxed to DateTime, so a null result would throw here rather
            // than return a default value.
            return (System.DateTime)invokeWebMethod(() => socialDataService.SetRating(url, rating, title, analysisDataEntry));
        }
    }
}
