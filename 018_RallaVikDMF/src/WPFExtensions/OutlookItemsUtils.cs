/*
 * Factory and helper for IOutlookData: InstantiateType picks the wrapper class for an e-mail from
 * the tracking server and the predictive filing type, and SetMvTrackingTagColumn writes a tracking
 * tag value into the e-mail's property values. Both methods are static and the class holds no
 * state.
 */
using RallaVik.DMF.Extensibility.PEF;
using RallaVik.DMF.ServiceTypes;
using System;

namespace RallaVik.DMF.WPFExtensions
{
    public class OutlookItemsUtils
    {
        #region Constructors
        public OutlookItemsUtils()
        {

        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Without a tracking server the result is always NormalOutlookData, whatever the filing
        /// type. With a server, the enum name Keywords_Extracted_Profile_Properties_Dates or the
        /// literal "2" gives KeywordOutlookData, and any other value, null included, gives
        /// TrackingTagOutlookData. For example, server "srv" with type "1" gives
        /// TrackingTagOutlookData.
        /// </summary>
        public static IOutlookData InstantiateType(IEmailProperties emailProps, string trackingServer, string predictiveFilingType)
        {
            if (String.IsNullOrEmpty(trackingServer))
            {
                return new NormalOutlookData(emailProps);
            }
            else if (predictiveFilingType == PredictiveFilingType.Keywords_Extracted_Profile_Properties_Dates.ToString() || predictiveFilingType == "2")
            {
                return new KeywordOutlookData(emailProps);
            }

            return new TrackingTagOutlookData(emailProps);
        }

        /// <summary>
        /// Sets the tracking tag column
        /// </summary>
        /// <param name="emailProps"></param>
        /// <param name="trackingServer"></param>
        /// <param name="predictiveFilingType"></param>
        /// <param name="mvTag"></param>
        public static void SetMvTrackingTagColumn(IEmailProperties emailProps, string trackingServer, string predictiveFilingType, string mvTag)
        {
            // Acts only when a tracking server is set and the type is Keywords_Groups by name or
            // "1". The value is upserted under ows_mvTrackingTag, so repeated calls overwrite it
            // rather than throw.
            if (!String.IsNullOrEmpty(trackingServer))
            {
                if (predictiveFilingType == PredictiveFilingType.Keywords_Groups.ToString() || predictiveFilingType == "1")
                {
                    if (emailProps.Values.ContainsKey("ows_mvTrackingTag"))
                    {
                        emailProps.Values["ows_mvTrackingTag"] = mvTag;
                    }
                    else
                    {
                        emailProps.Values.Add("ows_mvTrackingTag", mvTag);
                    }
                }
            }
        }
        #endregion
    }
}
