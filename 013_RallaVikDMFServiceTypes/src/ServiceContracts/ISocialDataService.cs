/*
 * Declares a WCF contract for reading and setting ratings on a URL, returning the SocialData types
 * directly.
 */
namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    using SocialData = RallaVik.SharePoint.WebServices.Core.SocialData;
    using System;
    using System.ServiceModel;

    [ServiceContract(Namespace = "http://rallavik.com.au/localservices")]
    public interface ISocialDataService
    {
        #region functions

        [OperationContract]
        SocialData.SocialRatingAverageDetail GetRatingAverageOnUrl(string url);

        /// <summary>
        /// GetRatingOfUserOnUrl and GetRatingsOfUser take accountname and url in opposite orders,
        /// so callers must match each signature.
        /// </summary>
        [OperationContract]
        SocialData.SocialRatingDetail GetRatingOfUserOnUrl(string accountname, string url);

        [OperationContract]
        SocialData.SocialRatingDetail[] GetRatingsOfUser(string url, string accountname);

        /// <summary>
        /// Returns a DateTime rather than the stored rating.
        /// </summary>
        [OperationContract]
        DateTime SetRating(string url, int rating, string title, SocialData.FeedbackData analysisDataEntry);

        #endregion functions
    }
}
