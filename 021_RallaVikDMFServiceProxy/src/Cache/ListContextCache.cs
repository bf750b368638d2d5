/*
 * Groups one set of list-related caches per list path and keeps those groups in a process-wide,
 * case-insensitive dictionary. Get creates a group the first time a path is used. Invalidate(path)
 * clears every group whose path starts with the given prefix.
 */
using RallaVik.DMF.ServiceTypes;
using System;
using System.Collections.Concurrent;
using System.Linq;

namespace RallaVik.DMF.ServiceProxy.Cache
{
	public class ListContextCache
	{
		private static ConcurrentDictionary<string, ListContextCache> s_listContextCaches =
			new ConcurrentDictionary<string, ListContextCache>(StringComparer.OrdinalIgnoreCase);

		public ContentTypeCache ContentTypeCache { get; } = new ContentTypeCache();

		public ListCache ListCache { get; } = new ListCache();

		public ContentTypeInfosCache ContentTypeInfosCache { get; } = new ContentTypeInfosCache();

		public WebCache WebCache { get; } = new WebCache();

		public FolderMetadataInfoCache FolderMetadataInfoCache { get; } = new FolderMetadataInfoCache();

		private readonly string _listPath;

		private ListContextCache(string listPath)
		{
			_listPath = listPath;
		}

		public void Invalidate()
		{
			this.ContentTypeCache.Invalidate();
			this.ListCache.Invalidate();
			this.ContentTypeInfosCache.Invalidate();
			this.WebCache.Invalidate();
			this.FolderMetadataInfoCache.Invalidate();
		}

		public static void Invalidate(string path)
		{
			if (string.IsNullOrWhiteSpace(path))
			{
				return;
			}

			s_listContextCaches
				.Where(x => x.Key.StartsWith(path, StringComparison.OrdinalIgnoreCase))
				.Select(x => x.Value)
				.ToList()
				.ForEach(x => x.Invalidate());
		}

		public static ListContextCache Get(string listPath)
		{
			// Under contention GetOrAdd may run the factory more than once, but only one instance
			// is kept per path.
			return s_listContextCaches.GetOrAdd(listPath, (key) => new ListContextCache(listPath));
		}
	}
}
