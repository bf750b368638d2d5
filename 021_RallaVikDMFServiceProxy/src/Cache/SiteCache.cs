using System;
using System.Runtime.Caching;

using RallaVik.SharePoint.Types;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Cache;
using System.Diagnostics;
using System.Globalization;

namespace RallaVik.DMF.ServiceProxy.Cache
{
	public class SiteCache : CacheBase
	{
		public static SiteCache Default { get; } = new SiteCache();

		private SiteCache()
		{
		}

		protected override CacheItemPolicy GetDefaultCacheItemPolicy()
		{
			return new CacheItemPolicy { SlidingExpiration = TimeSpan.FromMinutes(5) };
		}

		/// <summary>
		/// Gets site from cache based upon path.
		/// </summary>
		public miveRenSite GetSite(Uri path, Server server)
		{
			// The key is the absolute URI, but the service is called with the original string, and
			// that string also appears in the error.
			miveRenSite site =
				AddOrGetExisting(
					path.AbsoluteUri,
					() => GetSiteFromService(path, server),
					null
				);
			
			if (site == null)
			{
				Remove(path.AbsoluteUri);

				throw new CacheException("Failed to get site at " + path.OriginalString);
			}

			return site;
		}

		/// <summary>
		/// Retrieves an miveRenSite from a Service.
		/// </summary>
		private static miveRenSite GetSiteFromService(Uri path, Server server)
		{
			try
			{
				DMFServiceClient client = new DMFServiceClient(path.OriginalString, server);
				
				miveRenSite site = new miveRenSite(path);

				// the LCID may not be valid on the local system; fall back to the current culture in that case
				int validLCID = CultureInfo.CurrentCulture.LCID;

				// Only a "did not recognize" error from getLocalId falls back to the current
				// culture's LCID; any other error fails the whole fetch, which returns null.
				try
				{
					validLCID = client.getLocalId(site.UriString);
				}
				catch (Exception localIdException)
				{
					if (localIdException.Message.Contains("did not recognize"))
					{
						Trace.WriteLine(localIdException.ToString());
					}
					else
					{
						throw;
					}
				}

				site.LocaleID = validLCID;

				return site;
			}
			catch
			{
				// No caching if service cannot be reached
				return null;
			}
		}
	}
}
