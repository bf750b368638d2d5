/*
 * Provides user-agent strings for outgoing requests. One adds this assembly's version after the
 * DMF prefix; the other imitates a desktop browser.
 */
namespace RallaVik.SharePoint.WebServices.DMF
{
	public static class ServiceConstants
	{
		public static string DefaultUserAgent { get; } = string.Format("ISV|RallaVik|DMF/{0}", typeof(ServiceConstants).Assembly.GetName().Version);
		public static string DefaultNonSharePointUserAgent { get; } = @"Mozilla/5.0 (compatible; MSIE 9.0; Windows NT 6.1; WOW64; Trident/5.0)";
	}
}
