// Part of the stand-in for a SharePoint server with the vendor's server add-on (see Program.cs): what the CSOM stand-in
// (stubs/Microsoft.SharePoint.Client, ServerFarm) sends. sites.asmx GetUpdatedFormDigestInformation gives a request digest;
// _vti_bin/client.svc/ProcessQuery answers a <Request> with the farm's state (<Farm>: site collections, webs, libraries,
// folders and files with ids, versions (the earlier ones as <Version>), check-outs and column values) and takes a posted
// <Farm>, the state as the client changed it: moved, new and removed (<Removed>) folders and files, new contents (a new
// version), column values, check-outs and version labels, and new libraries, written to the data folder. What the client
// marks Unchanged is left as it is here.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace SharePointServer
{
    internal static class ClientService
    {
        private const string LibraryVersion = "15.0.4569.1000";
        private static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/", Sp = "http://schemas.microsoft.com/sharepoint/soap/";

        /// <summary>Answers the request when it is one of CSOM's; false for any other.</summary>
        public static bool Answer(Farm farm, HttpListenerContext context, string path)
        {
            var request = context.Request;
            if (request.HttpMethod == "POST" && path.EndsWith("/_vti_bin/sites.asmx", StringComparison.OrdinalIgnoreCase) &&
                (request.Headers["SOAPAction"] ?? "").Trim('"').EndsWith("/GetUpdatedFormDigestInformation", StringComparison.Ordinal))
            {
                string digest = "0x" + Guid.NewGuid().ToString("N").ToUpperInvariant() + "," + DateTime.UtcNow.ToString("dd MMM yyyy HH:mm:ss -0000");
                var envelope = new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap.NamespaceName), new XElement(Soap + "Body",
                    new XElement(Sp + "GetUpdatedFormDigestInformationResponse", new XElement(Sp + "GetUpdatedFormDigestInformationResult",
                        new XElement(Sp + "DigestValue", digest), new XElement(Sp + "TimeoutSeconds", 1800), new XElement(Sp + "WebFullUrl", farm.Abs(path.Substring(0, path.Length - "/_vti_bin/sites.asmx".Length))),
                        new XElement(Sp + "LibraryVersion", LibraryVersion), new XElement(Sp + "SupportedSchemaVersions", "14.0.0.0,15.0.0.0")))));
                Write(context.Response, "text/xml; charset=utf-8", envelope);
                return true;
            }
            if (request.HttpMethod != "POST" || !path.EndsWith("/_vti_bin/client.svc/ProcessQuery", StringComparison.OrdinalIgnoreCase))
                return false;
            var body = XElement.Load(request.InputStream);
            if (body.Name.LocalName == "Farm")
                Take(farm, body);
            Write(context.Response, "text/xml; charset=utf-8", State(farm));
            return true;
        }

        private static void Write(HttpListenerResponse response, string contentType, XElement content)
        {
            byte[] data = Encoding.UTF8.GetBytes(content.ToString(SaveOptions.DisableFormatting));
            response.ContentType = contentType;
            response.ContentLength64 = data.Length;
            response.OutputStream.Write(data, 0, data.Length);
        }

        private static XElement State(Farm farm)
        {
            var webs = farm.Webs();
            XElement WebState(Web web) => new XElement("Web", new XAttribute("Id", web.Id), new XAttribute("Url", farm.Abs(web.Path)), new XAttribute("Title", web.Title),
                new XAttribute("Description", web.Description), new XAttribute("WebTemplate", "STS#0"),
                farm.Libraries(web).Select(l => new XElement("List", new XAttribute("Id", l.Id), new XAttribute("Title", l.Title), new XAttribute("Url", l.Path),
                    new XAttribute("BaseTemplate", 101), Children(l, ""))),
                webs.Where(w => w.Parent?.Path == web.Path).Select(WebState));
            return new XElement("Farm", new XAttribute("LibraryVersion", LibraryVersion),
                webs.Where(w => w.Parent == null).Select(site => new XElement("Site", new XAttribute("Id", site.Id), new XAttribute("Url", farm.Abs(site.Path)), WebState(site))));
        }

        /// <summary>The folders and files directly in a library's folder ("" for its root).</summary>
        private static IEnumerable<XElement> Children(Library library, string folder)
        {
            var items = library.Items.Where(i => Library.Parent((string)i.Attribute("file")) == folder).ToList();
            IEnumerable<XElement> Fields(XElement item) => item.Elements("field").Select(f => new XElement("Field", new XAttribute("Name", (string)f.Attribute("name")), f.Value));
            return items.Where(library.IsFolder).Select(i => new XElement("Folder", new XAttribute("Name", Path.GetFileName((string)i.Attribute("file"))),
                    new XAttribute("UniqueId", (string)i.Attribute("uniqueId")), new XAttribute("ItemId", (int)i.Attribute("id")), Fields(i), Children(library, (string)i.Attribute("file"))))
                .Concat(items.Where(i => !library.IsFolder(i)).Select(i =>
                {
                    var version = i.Elements("version").LastOrDefault();
                    return new XElement("File", new XAttribute("Name", Path.GetFileName((string)i.Attribute("file"))), new XAttribute("UniqueId", (string)i.Attribute("uniqueId")),
                        new XAttribute("ItemId", (int)i.Attribute("id")), new XAttribute("Length", new FileInfo(library.Local((string)i.Attribute("file"))).Length),
                        new XAttribute("Version", (string)version?.Attribute("label") ?? "1.0"), new XAttribute("Comment", (string)version?.Attribute("comments") ?? ""),
                        i.Attribute("checkedOutTo") == null ? null : new XAttribute("CheckedOutTo", (string)i.Attribute("checkedOutTo")), Fields(i),
                        i.Elements("version").Where(v => v != version).Select(v => new XElement("Version", new XAttribute("Label", (string)v.Attribute("label")),
                            new XAttribute("Created", (string)v.Attribute("created")), new XAttribute("By", (string)v.Attribute("by")), new XAttribute("Comment", (string)v.Attribute("comments") ?? ""))));
                }));
        }

        /// <summary>Writes the posted state of every library of the farm's webs (a library it does not hold yet is made).</summary>
        private static void Take(Farm farm, XElement posted)
        {
            var webs = farm.Webs();
            var removed = new HashSet<Guid>(posted.Elements("Removed").Select(r => (Guid)r.Attribute("UniqueId")));
            foreach (var postedWeb in posted.Descendants("Web"))
            {
                var web = webs.FirstOrDefault(w => w.Id == (Guid)postedWeb.Attribute("Id"));
                if (web == null)
                    continue;
                foreach (var postedList in postedWeb.Elements("List"))
                {
                    string url = (string)postedList.Attribute("Url");
                    var library = farm.Libraries(web).FirstOrDefault(l => l.Id == (Guid)postedList.Attribute("Id") || string.Equals(l.Path, url, StringComparison.OrdinalIgnoreCase));
                    string name = url.Substring(url.LastIndexOf('/') + 1);
                    if (library == null && Farm.Visible(name))
                    {
                        string dir = Path.Combine(web.Dir, name);
                        Directory.CreateDirectory(dir);
                        new XElement("list", new XAttribute("title", (string)postedList.Attribute("Title"))).Save(Path.Combine(dir, "_list.xml"));
                        library = new Library(farm, web, dir);
                    }
                    if (library != null)
                        Take(farm, library, postedList, removed);
                }
            }
        }

        private static void Take(Farm farm, Library library, XElement postedList, HashSet<Guid> removed)
        {
            string RelOf(XElement e) => string.Join("/", e.AncestorsAndSelf().TakeWhile(a => a.Name != "List").Reverse().Select(a => (string)a.Attribute("Name")));
            var posted = postedList.Descendants().Where(e => e.Name == "Folder" || e.Name == "File").Select(e => (Rel: RelOf(e), Node: e))
                .Where(p => p.Rel.Split('/').All(Farm.Visible) && p.Node.Attribute("Unchanged") == null).ToList();
            // moved and renamed folders and files keep their item (found by its unique id)
            foreach (var (rel, node) in posted)
            {
                var item = library.Items.FirstOrDefault(i => Guid.Parse((string)i.Attribute("uniqueId")) == (Guid)node.Attribute("UniqueId"));
                string old = (string)item?.Attribute("file");
                if (old == null || old == rel || !Directory.Exists(library.Local(Library.Parent(rel))))
                    continue;
                if (node.Name == "Folder" && Directory.Exists(library.Local(old)) && !Directory.Exists(library.Local(rel)))
                    Directory.Move(library.Local(old), library.Local(rel));
                else if (node.Name == "File" && File.Exists(library.Local(old)) && !File.Exists(library.Local(rel)))
                    File.Move(library.Local(old), library.Local(rel));
                else
                    continue;
                foreach (var moved in library.Items.Where(i => Farm.Within((string)i.Attribute("file"), old)))
                    moved.SetAttributeValue("file", rel + ((string)moved.Attribute("file")).Substring(old.Length));
            }
            // removed ones, deepest first
            foreach (var item in library.Items.Where(i => removed.Contains(Guid.Parse((string)i.Attribute("uniqueId")))).OrderByDescending(i => ((string)i.Attribute("file")).Length).ToList())
            {
                string local = library.Local((string)item.Attribute("file"));
                if (Directory.Exists(local))
                    Directory.Delete(local, true);
                else if (File.Exists(local))
                    File.Delete(local);
                item.Remove();
            }
            // new ones and new contents
            foreach (var (rel, node) in posted)
            {
                var content = node.Element("Content");
                if (node.Name == "Folder")
                    Directory.CreateDirectory(library.Local(rel));
                else if (content != null || !File.Exists(library.Local(rel)))
                    File.WriteAllBytes(library.Local(rel), Convert.FromBase64String(content?.Value ?? ""));
            }
            library.Save();
            // the items (made for the new ones): unique id, column values, check-out, version
            var synced = new Library(farm, library.Web, library.Dir);
            foreach (var (rel, node) in posted)
            {
                var item = synced.Item(rel);
                if (item == null)
                    continue;
                item.SetAttributeValue("uniqueId", (Guid)node.Attribute("UniqueId"));
                item.Elements("field").Remove();
                item.AddFirst(node.Elements("Field").Select(f => new XElement("field", new XAttribute("name", (string)f.Attribute("Name")), f.Value)));
                if (node.Name == "Folder")
                    continue;
                if (node.Attribute("CheckedOutTo") == null)
                    item.Attribute("checkedOutTo")?.Remove();
                else if (item.Attribute("checkedOutTo") == null)
                    item.SetAttributeValue("checkedOutTo", Farm.User);
                var last = item.Elements("version").LastOrDefault();
                string label = (string)node.Attribute("Version");
                if (label != (string)last?.Attribute("label") || node.Element("Content") != null && node.Attribute("CheckedOutTo") == null)
                {
                    if (label == (string)last?.Attribute("label"))
                        last.Remove();
                    item.Add(new XElement("version", new XAttribute("label", label), new XAttribute("created", DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")),
                        new XAttribute("by", Farm.User), new XAttribute("size", new FileInfo(synced.Local(rel)).Length), new XAttribute("comments", (string)node.Attribute("Comment") ?? "")));
                }
            }
            synced.Save();
        }
    }
}
