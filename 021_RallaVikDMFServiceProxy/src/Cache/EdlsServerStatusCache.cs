/*
 * Caches a server status per scheme and host in one shared instance, loading it on a miss through
 * a channel to the EDLS service. The default policy it supplies is a five-minute sliding
 * expiration.
 */
using System;
using System.Runtime.Caching;

using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.SharePoint.WebServices.DMF.EDLS;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Cache;

namespace RallaVik.DMF.ServiceProxy.Cache
{
	public class EdlsServerStatusCache : CacheBase
	{
		public static EdlsServerStatusCache Default
		{
			get;
		} = new EdlsServerStatusCache();

		private EdlsServerStatusCache()
		{
		}

		protected override CacheItemPolicy GetDefaultCacheItemPolicy()
		{
			return new CacheItemPolicy() { SlidingExpiration = TimeSpan.FromMinutes(5) };
		}

		public ServerStatusInfo GetStatus(string path)
		{
			Uri uri = new Uri(path);
			return AddOrGetExisting(GetCacheKey(uri), () =>
			{
				try
				{
					ServerStatusInfo serverStatus = null;
					ServiceClient.EdlsService.RunOnChannel(
						(proxy) =>
						{
							// The full path is sent to the service, but only scheme and host form
							// the key, so the first path requested fills the entry for the whole
							// host.
							serverStatus = proxy.GetStatus(path);
						});

					return serverStatus;
				}
				catch
				{
					// No caching if service cannot be reached
					return null;
				}
			}, null);
		}

		#region Helper Methods
		static string GetCacheKey(Uri path)
		{
			return path.GetComponents(UriComponents.SchemeAndServer, UriFormat.SafeUnescaped);
		}
		#endregion
	}
}
