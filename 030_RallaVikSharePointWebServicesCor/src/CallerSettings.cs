namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// A class to set global RallaVik SharePoint Core settings.
    /// </summary>
    public class CallerSettings
    {
    
        /// <summary>
        /// Define the logger used (if set).
        /// </summary>
        public static ILogger logger;
    }
}
