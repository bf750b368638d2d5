/*
 * Holds a process-wide default user agent string that callers can read or replace at any time.
 */
namespace RallaVik.SharePoint.WebServices.Core
{
    public static class ServiceManager
    {
        public static string DefaultUserAgent
        {
            get => s_defaultUserAgent;
            set => s_defaultUserAgent = value;
        }
        private static string s_defaultUserAgent = "Mozilla/5.0 (compatible; MSIE 9.0; Windows NT 6.1; WOW64; Trident/5.0)";
    }
}
