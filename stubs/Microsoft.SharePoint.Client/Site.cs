// Stand-in for Microsoft.SharePoint.Client.Site (SharePoint CSOM, not served here): a site collection of the in-memory farm.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.SharePoint.Client
{
    public class Site : ClientObject
    {
        public Site(ClientRuntimeContext context) : base(context)
        {
            Features = new FeatureCollection(context);
            CustomListTemplates = new ListTemplateCollection(context);
            RecycleBin = new RecycleBinItemCollection(context);
        }

        public Guid Id { get; internal set; }

        public string Url { get; internal set; }

        public Web RootWeb { get; internal set; }

        internal string HubSiteUrl { get; set; }

        public FeatureCollection Features { get; }

        /// <summary>The list templates uploaded to the site collection's list template gallery.</summary>
        public ListTemplateCollection CustomListTemplates { get; }

        public ListTemplateCollection GetCustomListTemplates(Web web)
        {
            return CustomListTemplates;
        }

        public RecycleBinItemCollection RecycleBin { get; }

        public Web OpenWebById(Guid gWebId)
        {
            Web web = AllWebs().FirstOrDefault(w => w.Id == gWebId);
            if (web == null)
            {
                InMemoryFarm.Fail("The web does not exist.", "System.IO.FileNotFoundException");
            }
            return web ?? new Web(Context) { Missing = true };
        }

        /// <summary>The farm keeps no change log: no changes.</summary>
        public ChangeCollection GetChanges(ChangeQuery query) => query.NoChanges(Context);

        /// <summary>The farm runs no copy jobs: none is created.</summary>
        public IList<CopyMigrationInfo> CreateCopyJobs(string[] exportObjectUris, string destinationUri, CopyMigrationOptions options) => new List<CopyMigrationInfo>();

        public ClientResult<CopyJobProgress> GetCopyJobProgress(CopyMigrationInfo copyJobInfo) => new ClientResult<CopyJobProgress>(new CopyJobProgress());

        /// <summary>The folder of any list of the site collection at the server-relative URL, or null.</summary>
        internal Folder FolderAt(string serverRelativeUrl) => AllWebs().SelectMany(w => w.Lists).SelectMany(l => l.RootFolder.AllFolders())
            .FirstOrDefault(f => f.ServerRelativeUrl.Equals(serverRelativeUrl.TrimEnd('/'), StringComparison.OrdinalIgnoreCase));

        internal IEnumerable<Web> AllWebs() => RootWeb?.AllWebs() ?? new Web[0];

        private readonly Dictionary<string, File> _missingFiles = new Dictionary<string, File>(StringComparer.OrdinalIgnoreCase);

        /// <summary>The object for a file not at the server-relative URL: the same one each time, so that a file made there
        /// later (FileCollection.Add) is the object asked for before, as a path names a file on the server.</summary>
        internal File MissingFile(ClientRuntimeContext context, string url)
        {
            if (!_missingFiles.TryGetValue(url, out File file))
            {
                _missingFiles[url] = file = new File(context) { Missing = true, Name = url.Substring(url.LastIndexOf('/') + 1), ServerRelativeUrl = url };
            }
            return file;
        }

        internal File TakeMissingFile(string url)
        {
            if (_missingFiles.TryGetValue(url, out File file))
            {
                _missingFiles.Remove(url);
            }
            return file;
        }
    }
}
