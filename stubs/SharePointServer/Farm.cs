// Part of the stand-in for a SharePoint server with the vendor's server add-on (see Program.cs): the farm it holds, read
// from its data folder at each request. A directory holding _web.xml (<web title=".." description=".." />) is a web; the
// first web on a path is the root web of a site collection (hub="true" in its _web.xml makes it a hub site); the other directories of a web are its libraries, whose
// directories and files are folders and files. A library's _list.xml keeps its title, the items' ids, column values,
// versions and check-outs (made for the files found without it). Names starting with '_' or '.' are not content.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;

namespace SharePointServer
{
    internal sealed class Web
    {
        public string Dir, Path, Title, Description; // Path: server-relative, "" for the root web
        public bool Hub;
        public Web Parent;
        public Web Site => Parent?.Site ?? this;
        public Guid Id => Farm.IdOf("web" + Path);
    }

    internal sealed class Library
    {
        private readonly Farm _farm;

        public Library(Farm farm, Web web, string dir)
        {
            _farm = farm;
            Web = web;
            Dir = dir;
            Path = web.Path + "/" + System.IO.Path.GetFileName(dir);
            Meta = File.Exists(MetaFile) ? XElement.Load(MetaFile) : new XElement("list");
            Title = (string)Meta.Attribute("title") ?? System.IO.Path.GetFileName(dir);
            Sync();
        }

        public readonly Web Web;
        public readonly string Dir, Path, Title;
        public readonly XElement Meta;
        public Guid Id => Farm.IdOf("list" + Path);
        public IEnumerable<XElement> Items => Meta.Elements("item");
        private string MetaFile => System.IO.Path.Combine(Dir, "_list.xml");

        public bool Is(string name) => string.Equals(name, Title, StringComparison.OrdinalIgnoreCase) ||
            string.Equals(name, System.IO.Path.GetFileName(Dir), StringComparison.OrdinalIgnoreCase) || Guid.TryParse(name, out Guid id) && id == Id;

        public string Rel(string path) => path.Length > Path.Length ? path.Substring(Path.Length + 1) : "";
        public string Local(string rel) => System.IO.Path.Combine(Dir, rel.Replace('/', System.IO.Path.DirectorySeparatorChar));
        public string FullPath(XElement item) => Path + "/" + (string)item.Attribute("file");
        public bool IsFolder(XElement item) => Directory.Exists(Local((string)item.Attribute("file")));
        public XElement Item(string rel) => Items.FirstOrDefault(i => string.Equals((string)i.Attribute("file"), rel, StringComparison.OrdinalIgnoreCase));

        /// <summary>A file's ETag as SharePoint sends it: "{unique id},version", the version major * 512 + minor (as CSOM's File.ETag).</summary>
        public static string ETag(XElement item)
        {
            string[] label = ((string)item.Elements("version").LastOrDefault()?.Attribute("label") ?? "1.0").Split('.');
            return "\"{" + ((string)item.Attribute("uniqueId")).ToUpperInvariant() + "}," + (int.Parse(label[0]) * 512 + int.Parse(label[1])) + "\"";
        }
        public static string Parent(string rel) => rel.Contains('/') ? rel.Substring(0, rel.LastIndexOf('/')) : "";

        /// <summary>An item for every file and folder on disk (a file's first version from its date and size); none for the gone.</summary>
        private void Sync()
        {
            var onDisk = Directory.EnumerateFileSystemEntries(Dir, "*", SearchOption.AllDirectories)
                .Select(f => f.Substring(Dir.Length + 1).Replace(System.IO.Path.DirectorySeparatorChar, '/'))
                .Where(rel => rel.Split('/').All(Farm.Visible)).ToList();
            bool changed = false;
            foreach (var item in Items.Where(i => !onDisk.Contains((string)i.Attribute("file"), StringComparer.OrdinalIgnoreCase)).ToList())
            {
                item.Remove();
                changed = true;
            }
            int next = Items.Select(i => (int)i.Attribute("id")).DefaultIfEmpty().Max() + 1;
            foreach (var rel in onDisk.Where(rel => Item(rel) == null))
            {
                var item = new XElement("item", new XAttribute("id", next++), new XAttribute("uniqueId", Guid.NewGuid()), new XAttribute("file", rel));
                if (File.Exists(Local(rel)))
                    item.Add(Version("1.0", File.GetLastWriteTimeUtc(Local(rel)), new FileInfo(Local(rel)).Length, ""));
                Meta.Add(item);
                changed = true;
            }
            if (changed)
                Save();
        }

        public void Save()
        {
            Meta.SetAttributeValue("title", Title);
            Meta.Save(MetaFile);
        }

        private static XElement Version(string label, DateTime created, long size, string comments) =>
            new XElement("version", new XAttribute("label", label), new XAttribute("created", created.ToString("yyyy-MM-ddTHH:mm:ssZ")),
                new XAttribute("by", Farm.User), new XAttribute("size", size), new XAttribute("comments", comments ?? ""));

        /// <summary>A new version of the file as it is now: minor (0), major (1) or over the current one (2).</summary>
        public void AddVersion(XElement item, int checkInType, string comments)
        {
            var last = item.Elements("version").LastOrDefault();
            string[] label = ((string)last?.Attribute("label") ?? "0.0").Split('.');
            int major = int.Parse(label[0]), minor = int.Parse(label[1]);
            string next = checkInType == 0 ? major + "." + (minor + 1) : checkInType == 1 || last == null ? (major + 1) + ".0" : major + "." + minor;
            if (checkInType == 2)
                last?.Remove();
            item.Add(Version(next, DateTime.UtcNow, new FileInfo(Local((string)item.Attribute("file"))).Length, comments));
        }

        /// <summary>Writes the file (its folder must exist) and its column values; a new version unless it is checked out.</summary>
        public XElement Upload(string rel, byte[] data, IEnumerable<XElement> properties)
        {
            if (!rel.Split('/').All(Farm.Visible))
                throw new SoapFault("The file name " + rel + " is not allowed.");
            if (!Directory.Exists(Local(Parent(rel))))
                throw new SoapFault("The folder " + _farm.Abs(Path + "/" + Parent(rel)) + " does not exist.");
            var item = Item(rel);
            SharePointSoap.KeepVersion(this, item);
            File.WriteAllBytes(Local(rel), data);
            if (item == null)
            {
                Sync();
                item = Item(rel);
            }
            else if (item.Attribute("checkedOutTo") == null)
            {
                AddVersion(item, 1, "");
            }
            foreach (var property in properties)
            {
                item.Elements("field").Where(f => (string)f.Attribute("name") == (string)property.Attribute("name")).Remove();
                item.AddFirst(new XElement("field", new XAttribute("name", (string)property.Attribute("name")), property.Value));
            }
            Save();
            return item;
        }
    }

    internal sealed class Farm
    {
        public const string User = @"STANDIN\user", UserName = "Stand-in User";

        public Farm(string root)
        {
            Root = root;
        }

        public string Root { get; }

        /// <summary>Scheme and authority of the request being answered (http://127.0.0.1:port).</summary>
        public string BaseUrl { get; set; }

        public static Guid IdOf(string key)
        {
            using (var md5 = MD5.Create())
                return new Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(key.ToLowerInvariant())));
        }

        public static bool Visible(string name) => name.Length > 0 && name[0] != '_' && name[0] != '.';

        public string Abs(string path) => BaseUrl + path;

        /// <summary>The server-relative path of an absolute or server-relative URL, unescaped, without a closing '/'.</summary>
        public static string PathOf(string url)
        {
            if (Uri.TryCreate(url ?? "", UriKind.Absolute, out Uri uri) && uri.Scheme.StartsWith("http"))
                url = uri.AbsolutePath;
            url = Uri.UnescapeDataString(url ?? "").TrimEnd('/');
            return url.Length == 0 || url[0] == '/' ? url : "/" + url;
        }

        public List<Web> Webs()
        {
            var webs = new List<Web>();
            Walk(Root, "", null, webs);
            return webs;
        }

        private static void Walk(string dir, string path, Web parent, List<Web> webs)
        {
            string marker = Path.Combine(dir, "_web.xml");
            if (File.Exists(marker))
            {
                var xml = XElement.Load(marker);
                parent = new Web { Dir = dir, Path = path, Parent = parent, Title = (string)xml.Attribute("title") ?? Path.GetFileName(dir), Description = (string)xml.Attribute("description") ?? "",
                    Hub = parent == null && ((bool?)xml.Attribute("hub") ?? false) };
                webs.Add(parent);
            }
            // below a web, only webs are walked: its other directories are its libraries
            foreach (var sub in Directory.GetDirectories(dir).Where(d => Visible(Path.GetFileName(d))).OrderBy(d => d, StringComparer.Ordinal))
                if (parent == null || File.Exists(Path.Combine(sub, "_web.xml")))
                    Walk(sub, path + "/" + Path.GetFileName(sub), parent, webs);
        }

        public Web WebById(string id)
        {
            return Webs().FirstOrDefault(w => Guid.TryParse(id, out Guid guid) && w.Id == guid) ?? throw new SoapFault("The web " + id + " does not exist.");
        }

        public static bool Within(string path, string container) =>
            path.Equals(container, StringComparison.OrdinalIgnoreCase) || path.StartsWith(container + "/", StringComparison.OrdinalIgnoreCase);

        public Web WebOf(string path) => Webs().Where(w => Within(path, w.Path)).OrderByDescending(w => w.Path.Length).FirstOrDefault();

        public IEnumerable<Library> Libraries(Web web) => Directory.GetDirectories(web.Dir)
            .Where(d => Visible(Path.GetFileName(d)) && !File.Exists(Path.Combine(d, "_web.xml"))).OrderBy(d => d, StringComparer.Ordinal)
            .Select(d => new Library(this, web, d));

        public Library LibraryOf(string path)
        {
            var web = WebOf(path);
            return web == null ? null : Libraries(web).FirstOrDefault(l => Within(path, l.Path));
        }

        /// <summary>The file at the URL and its library; a fault when there is none.</summary>
        public (Library Library, XElement Item) FileAt(string url)
        {
            string path = PathOf(url);
            var library = LibraryOf(path);
            var item = library?.Item(library.Rel(path));
            if (item == null || library.IsFolder(item))
                throw new SoapFault("The file " + url + " does not exist.");
            return (library, item);
        }
    }

    internal sealed class SoapFault : Exception
    {
        public SoapFault(string message) : base(message)
        {
        }
    }
}
