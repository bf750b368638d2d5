using System;
using System.IO;
using DMFUtilities;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.SharePointArtifacts;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// A SharePoint place to open or save: a file or a folder with its library and site.
    /// </summary>
    public class SPLocation : ISPLocation
    {
        public string FileName { get; private set; }
        public string FilePath { get; private set; }
        public string ListPath { get; private set; }
        public Guid ListId { get; private set; }
        public string ListTitle { get; private set; }
        public string WebUrl { get; private set; }
        public string WebTitle { get; private set; }
        public Guid WebId { get; private set; }
        public string Path { get; private set; }
        public string Name { get; private set; }
        public bool IsFile { get; private set; }
        public bool IsFolder => !IsFile;
        public IServer Server => GetServer();

        public Server GetServer() => ServerCollection.Current[WebUrl];

        /// <summary>
        /// From a file or folder URL; the site and library are read through the local service.
        /// </summary>
        public static SPLocation FromPath(string path, bool isFile = true)
        {
            miveRenWeb web = null;
            miveRenLiteList list = null;
            var folder = isFile ? path.Substring(0, Math.Max(path.LastIndexOf('/'), 0)) : path;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                web = proxy.GetLiteWeb(proxy.GetWebUrlFromUrl(path));
                list = proxy.GetLiteListByPath(folder);
            });
            return FromArtifacts(web, list, path, Uri.UnescapeDataString(System.IO.Path.GetFileName(path.TrimEnd('/'))), isFile);
        }

        /// <summary>
        /// The place chosen in the save dialog (its file URL), with the dialog's site and library names where the
        /// service found none.
        /// </summary>
        public static SPLocation FromDialog(Windows.SaveDialog dialog)
        {
            var location = FromPath(dialog.FullURL, true);
            location.WebUrl = location.WebUrl ?? dialog.Site;
            location.ListTitle = location.ListTitle ?? dialog.ListName;
            location.ListPath = location.ListPath ?? dialog.ListFullURL;
            return location;
        }

        public static SPLocation FromArtifacts(miveRenWeb web, ImvSPList list, string path, string name, bool isFile) => new SPLocation
        {
            Path = path,
            Name = name,
            IsFile = isFile,
            FileName = isFile ? name : null,
            FilePath = isFile ? path : null,
            WebUrl = web?.FullPathString,
            WebTitle = web?.DisplayText,
            WebId = web?.ID ?? Guid.Empty,
            ListPath = list?.FullPathString,
            ListId = list?.ID ?? Guid.Empty,
            ListTitle = list?.DisplayText
        };

        /// <summary>
        /// An absolute http(s) URL.
        /// </summary>
        public static bool IsUrl(string path, out Uri uri) =>
            Uri.TryCreate(path, UriKind.Absolute, out uri) && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps);

        /// <summary>
        /// An http(s) URL of a file: its last segment has an extension (an unsaved document has none).
        /// </summary>
        public static bool IsValidFileUrl(string url) =>
            IsUrl(url, out var uri) && !string.IsNullOrEmpty(System.IO.Path.GetExtension(uri.AbsolutePath.TrimEnd('/')));
    }
}
