/*
 * Caches the version string a server's UDN service reports for each server path and turns it into
 * a Version. An unparsable reply becomes 0.0.0.0. A pair of string extensions does the parsing.
 */
using System;
using System.Runtime.Caching;

using Microsoft.Deployment.WindowsInstaller;

using RallaVik.DMF.Cache;

namespace RallaVik.DMF.ServiceProxy.Cache
{
	static internal class StringExtensions
	{
		static internal Version AsVersion(this string str)
		{
			if (string.IsNullOrWhiteSpace(str))
			{
				return null;
			}

			Version version;
			if (Version.TryParse(str, out version))
			{
				return version;
			}
			return null;
		}

		static internal bool IsVersion(this string str)
		{
			return str.AsVersion() != null;
		}
	}

	public class UdnServerVersionCache : CacheBase
	{
		public static UdnServerVersionCache Default { get; } = new UdnServerVersionCache();

		private UdnServerVersionCache()
		{
		}

		protected override CacheItemPolicy GetDefaultCacheItemPolicy()
		{
			return new CacheItemPolicy { SlidingExpiration = TimeSpan.FromMinutes(5) };
		}

		public Version GetVersion(string serverPath)
		{
			return AddOrGetExisting(serverPath, () =>
			{
				string extractorVersion = UdnServiceClient.GetVersion(serverPath);

				if (!extractorVersion.IsVersion())
				{
					return new Version(0,0,0,0);
				}

				return extractorVersion.AsVersion();
			}, null);
		}
	}
}
