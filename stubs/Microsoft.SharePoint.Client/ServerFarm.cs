// Part of the stand-in for SharePoint CSOM (not served here): the site collections of a server, read into the stand-in's
// object model for one ClientContext. The context posts to the site's _vti_bin/client.svc/ProcessQuery (with the request
// digest and sign-in of ExecutingWebRequest): a <Request> is answered with the server's state (<Farm>: site collections,
// webs, libraries, folders and files with their ids, versions, check-outs and column values); a <Farm> is that state as
// the context changed it, which the server takes: new contents included, the folders and files the context did not change
// marked Unchanged, those it removed listed as <Removed>, so that what others wrote meanwhile stays. A file's content, and
// an earlier version's, is read by GET on first use.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml.Linq;

namespace Microsoft.SharePoint.Client
{
    internal sealed class ServerFarm
    {
        private readonly ClientContext _context;
        private readonly List<Site> _sites = new List<Site>();
        private Exception _failure;
        private string _state;
        private Dictionary<Guid, string> _synced = new Dictionary<Guid, string>();

        private const string Request = "<Request xmlns=\"http://schemas.microsoft.com/sharepoint/clientquery/2009\"><Actions /></Request>";

        private ServerFarm(ClientContext context)
        {
            _context = context;
        }

        public IReadOnlyList<Site> Sites => _sites;

        /// <summary>Reads the server's state; a server that cannot be read fails the context's next query.</summary>
        public static ServerFarm Read(ClientContext context)
        {
            ServerFarm farm = new ServerFarm(context);
            try
            {
                string response = context.ProcessQuery(Request);
                XElement state = response.StartsWith("[") ? new XElement("Farm", new XAttribute("LibraryVersion", System.Text.RegularExpressions.Regex.Match(response, "\"LibraryVersion\"\\s*:\\s*\"([0-9.]+)\"").Groups[1].Value)) : XElement.Parse(response);
                context.ReadServerVersion((string)state.Attribute("LibraryVersion"));
                foreach (XElement site in state.Elements("Site"))
                {
                    Site read = new Site(context) { Id = (Guid)site.Attribute("Id"), Url = (string)site.Attribute("Url") };
                    read.RootWeb = farm.ReadWeb(read, null, site.Element("Web"));
                    farm._sites.Add(read);
                }
                farm.Synced(farm.State(false));
            }
            catch (Exception ex) when (ex is WebException || ex is ClientRequestException || ex is System.Xml.XmlException)
            {
                farm._failure = ex;
            }
            return farm;
        }

        public Site FindSite(string url)
        {
            url = InMemoryFarm.Normalise(url);
            return _sites.Where(s => url.Equals(s.Url, StringComparison.OrdinalIgnoreCase) || url.StartsWith(s.Url + "/", StringComparison.OrdinalIgnoreCase))
                .OrderByDescending(s => s.Url.Length).FirstOrDefault();
        }

        /// <summary>Looks a file the context's model lacks up on the server again (written there since the context read it,
        /// e.g. by a PUT): the object asked for becomes that file, in its folder, with its item. False when the server lacks it too.</summary>
        public bool Find(File missing)
        {
            XElement state;
            try
            {
                state = XElement.Parse(_context.ProcessQuery(Request));
            }
            catch (Exception ex) when (ex is WebException || ex is ClientRequestException || ex is System.Xml.XmlException)
            {
                return false;
            }
            string UrlOf(XElement e) => (string)e.Ancestors("List").First().Attribute("Url") + string.Concat(e.AncestorsAndSelf().TakeWhile(a => a.Name != "List").Reverse().Select(a => "/" + (string)a.Attribute("Name")));
            string url = missing.ServerRelativeUrl;
            XElement found = state.Descendants("File").FirstOrDefault(f => UrlOf(f).Equals(url, StringComparison.OrdinalIgnoreCase));
            Folder folder = found == null ? null : _sites.Select(s => s.FolderAt(url.Substring(0, url.LastIndexOf('/')))).FirstOrDefault(f => f != null);
            if (folder?.ParentList == null || folder.Files.Any(f => f.Name.Equals((string)found.Attribute("Name"), StringComparison.OrdinalIgnoreCase)))
            {
                return false;
            }
            folder.ParentList.ParentWeb?.Site?.TakeMissingFile(url);
            missing.Missing = false;
            ReadFile(folder.ParentList, folder, found, missing);
            XElement own = State(false).Descendants("File").First(f => (Guid)f.Attribute("UniqueId") == missing.UniqueId);
            _synced[missing.UniqueId] = Own(own);
            return true;
        }

        public Web FindWeb(string url) => FindSite(url)?.AllWebs().FirstOrDefault(w => w.Url.Equals(InMemoryFarm.Normalise(url), StringComparison.OrdinalIgnoreCase));

        /// <summary>Sends the state to the server when the context changed it.</summary>
        public void Write()
        {
            if (_failure != null)
            {
                throw _failure;
            }
            XElement now = State(false);
            List<File> changed = Files().Where(f => f.ContentChanged).ToList();
            if (now.ToString(SaveOptions.DisableFormatting) == _state && changed.Count == 0)
            {
                return;
            }
            XElement posted = State(true);
            List<XElement> items = posted.Descendants().Where(e => e.Name == "Folder" || e.Name == "File").ToList();
            foreach (XElement item in items.Where(e => _synced.TryGetValue((Guid)e.Attribute("UniqueId"), out string was) && was == Own(e) && e.Element("Content") == null))
            {
                item.SetAttributeValue("Unchanged", true);
            }
            HashSet<Guid> present = new HashSet<Guid>(items.Select(e => (Guid)e.Attribute("UniqueId")));
            posted.Add(_synced.Keys.Where(id => !present.Contains(id)).Select(id => new XElement("Removed", new XAttribute("UniqueId", id))));
            _context.ProcessQuery(posted.ToString(SaveOptions.DisableFormatting));
            Synced(now);
            changed.ForEach(f => f.ContentChanged = false);
        }

        /// <summary>Remembers the state as the server now holds it.</summary>
        private void Synced(XElement state)
        {
            _state = state.ToString(SaveOptions.DisableFormatting);
            _synced = state.Descendants().Where(e => e.Name == "Folder" || e.Name == "File").ToDictionary(e => (Guid)e.Attribute("UniqueId"), Own);
        }

        /// <summary>A folder's or file's own state: its place (the folder or list holding it), attributes and column values, without what it holds.</summary>
        private static string Own(XElement item) => (string)item.Parent.Attribute("UniqueId") + (string)item.Parent.Attribute("Id") +
            new XElement(item.Name, item.Attributes(), item.Elements("Field")).ToString(SaveOptions.DisableFormatting);

        private IEnumerable<File> Files() => _sites.SelectMany(s => s.AllWebs()).SelectMany(w => w.AllFiles());

        private Web ReadWeb(Site site, Web parent, XElement x)
        {
            Web web = Web.Create(_context, site, parent, (string)x.Attribute("Url"), (string)x.Attribute("Title"), (string)x.Attribute("WebTemplate"), 1033);
            web.Id = (Guid)x.Attribute("Id");
            web.Description = (string)x.Attribute("Description") ?? string.Empty;
            foreach (XElement l in x.Elements("List"))
            {
                string url = (string)l.Attribute("Url");
                List list = web.Lists.Add(new ListCreationInformation { Title = (string)l.Attribute("Title"), Url = url.Substring(url.LastIndexOf('/') + 1), TemplateType = (int)l.Attribute("BaseTemplate") });
                list.Id = (Guid)l.Attribute("Id");
                list.RootFolder.Properties["vti_listname"] = list.Id.ToString("B");
                // the list's own content type has the id the server gives it: its parent's id, "00" and the list's id
                ContentType own = list.ContentTypes.Items[0];
                own.Id = new ContentTypeId(own.StringId.Substring(0, own.StringId.Length - 32) + list.Id.ToString("N").ToUpperInvariant());
                ReadFolder(list, list.RootFolder, l);
            }
            foreach (XElement w in x.Elements("Web"))
            {
                web.Webs.AddItem(ReadWeb(site, web, w));
            }
            return web;
        }

        private void ReadFolder(List list, Folder folder, XElement x)
        {
            foreach (XElement f in x.Elements("Folder"))
            {
                Folder read = folder.Folders.Add((string)f.Attribute("Name"));
                read.UniqueId = (Guid)f.Attribute("UniqueId");
                ListItem item = ReadItem(list, f);
                item.Folder = read;
                read.ListItemAllFields = item;
                ReadFolder(list, read, f);
            }
            foreach (XElement f in x.Elements("File"))
            {
                ReadFile(list, folder, f, new File(_context));
            }
        }

        /// <summary>Reads a file of the folder into the object given (a new one, or the one asked for while the model lacked it).</summary>
        private void ReadFile(List list, Folder folder, XElement f, File file)
        {
            string url = folder.ServerRelativeUrl + "/" + (string)f.Attribute("Name");
            string[] version = ((string)f.Attribute("Version") ?? "1.0").Split('.');
            file.Name = (string)f.Attribute("Name");
            file.ServerRelativeUrl = url;
            file.ParentFolder = folder;
            file.UniqueId = (Guid)f.Attribute("UniqueId");
            file.MajorVersion = int.Parse(version[0]);
            file.MinorVersion = int.Parse(version[1]);
            file.ServerLength = (long)f.Attribute("Length");
            file.ContentSource = () => Download(url);
            foreach (XElement v in f.Elements("Version"))
            {
                // an earlier version, read from its URL below the web on first use
                string[] number = ((string)v.Attribute("Label")).Split('.');
                int id = int.Parse(number[0]) * 512 + int.Parse(number[1]);
                string history = file.HistoryUrl(id);
                file.Versions.AddItem(new FileVersion(_context)
                {
                    ID = id, VersionLabel = (string)v.Attribute("Label"), Url = history, Created = (DateTime)v.Attribute("Created"),
                    CreatedBy = new User(_context) { LoginName = (string)v.Attribute("By"), Title = (string)v.Attribute("By") }, CheckInComment = (string)v.Attribute("Comment"),
                    ContentSource = () => Download(list.ParentWeb.ServerRelativeUrl.TrimEnd('/') + "/" + history),
                });
            }
            folder.Files.AddItem(file);
            if (f.Attribute("CheckedOutTo") != null)
            {
                file.CheckOutType = CheckOutType.Online;
                file.CheckedOutByUser = new User(_context) { LoginName = (string)f.Attribute("CheckedOutTo"), Title = (string)f.Attribute("CheckedOutTo") };
            }
            ListItem item = ReadItem(list, f, file.ItemIfMade);
            item.File = file;
            item["FileLeafRef"] = file.Name;
            item["FileRef"] = url;
            file.ListItemAllFields = item;
        }

        private static ListItem ReadItem(List list, XElement x, ListItem asked = null)
        {
            ListItem item = list.AddItem(new ListItemCreationInformation());
            if (asked != null)
            {
                // the item asked for while the model lacked its file becomes the server's
                item.RemoveFromParent();
                asked.Missing = false;
                asked.MissingMessage = null;
                asked.ParentList = list;
                asked.ContentType = item.ContentType;
                item = list.Items.AddItem(asked);
            }
            item.Id = (int)x.Attribute("ItemId");
            item["ContentTypeId"] = item.ContentType?.StringId;
            foreach (XElement field in x.Elements("Field"))
            {
                item[(string)field.Attribute("Name")] = field.Value;
            }
            return item;
        }

        private byte[] Download(string serverRelativeUrl)
        {
            WebRequest request = WebRequest.Create(new Uri(new Uri(_context.Url), serverRelativeUrl));
            request.Credentials = _context.Credentials;
            using (WebResponse response = request.GetResponse())
            using (MemoryStream memory = new MemoryStream())
            {
                response.GetResponseStream().CopyTo(memory);
                return memory.ToArray();
            }
        }

        /// <summary>The state in the form the server sends it; with the contents that changed when they are to be sent.</summary>
        private XElement State(bool withContent)
        {
            XElement WebState(Web web) => new XElement("Web", new XAttribute("Id", web.Id), new XAttribute("Url", web.Url), new XAttribute("Title", web.Title ?? string.Empty),
                new XAttribute("Description", web.Description ?? string.Empty), new XAttribute("WebTemplate", web.WebTemplate + "#" + web.Configuration),
                web.Lists.AsEnumerable().Select(l => new XElement("List", new XAttribute("Id", l.Id), new XAttribute("Title", l.Title), new XAttribute("Url", l.RootFolder.ServerRelativeUrl),
                    new XAttribute("BaseTemplate", l.BaseTemplate), FolderState(l.RootFolder))),
                web.Webs.AsEnumerable().Select(WebState));
            IEnumerable<XElement> Fields(ListItem item) => (item?.FieldValuesAsText.FieldValues ?? new Dictionary<string, string>())
                .Where(v => v.Key != "FileLeafRef" && v.Key != "FileRef" && v.Key != "ContentTypeId").Select(v => new XElement("Field", new XAttribute("Name", v.Key), v.Value));
            IEnumerable<XElement> FolderState(Folder folder) => folder.Folders.AsEnumerable().Select(f => new XElement("Folder", new XAttribute("Name", f.Name), new XAttribute("UniqueId", f.UniqueId),
                    new XAttribute("ItemId", f.ItemIfMade?.Id ?? 0), Fields(f.ItemIfMade), FolderState(f)))
                .Concat(folder.Files.AsEnumerable().Select(f => new XElement("File", new XAttribute("Name", f.Name), new XAttribute("UniqueId", f.UniqueId), new XAttribute("ItemId", f.ItemIfMade?.Id ?? 0),
                    new XAttribute("Length", f.Length), new XAttribute("Version", f.UIVersionLabel), f.CheckOutType == CheckOutType.None ? null : new XAttribute("CheckedOutTo", f.CheckedOutByUser.LoginName ?? string.Empty),
                    new XAttribute("Comment", f.CheckInComment), Fields(f.ItemIfMade), withContent && f.ContentChanged ? new XElement("Content", Convert.ToBase64String(f.Content ?? new byte[0])) : null)));
            return new XElement("Farm", _sites.Select(s => new XElement("Site", new XAttribute("Id", s.Id), new XAttribute("Url", s.Url), WebState(s.RootWeb))));
        }
    }
}
