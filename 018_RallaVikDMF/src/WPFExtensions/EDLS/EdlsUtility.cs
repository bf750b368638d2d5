using RallaVik.DMF.ServiceProxy.Cache;

namespace RallaVik.DMF.WPFExtensions.EDLS
{
    public static class EdlsUtility
    {
        /// <summary>Whether the web application runs the EDLS service (its status answers; cached for five minutes).</summary>
        public static bool ServerExists(string webAppUrl) =>
            !string.IsNullOrEmpty(webAppUrl) && EdlsServerStatusCache.Default.GetStatus(webAppUrl) != null;
    }
}
