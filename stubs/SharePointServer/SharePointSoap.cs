// Part of the stand-in for a SharePoint server with the vendor's server add-on (see Program.cs): the SOAP operations the
// explorer, the uploaders and the item operations send beyond browsing, check-out / in and upload: list details and
// content types, filtered sites and folders, list items by path, copy / move, column updates, searches with sort, location
// and paging, the site-tree search (DMF server service), GetList / GetListContentTypes (Lists) and restoring / deleting a
// version (Versions), answered from the data folder like the rest and written back to it. A library's content types are
// computed: "Document" with the columns its items hold (Title always) and "Folder". The content of a file's earlier
// versions is kept in its library's _history/<item id>/<version label> as the file is overwritten.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace SharePointServer
{
    internal static class SharePointSoap
    {
        private static readonly XNamespace Sp = "http://schemas.microsoft.com/sharepoint/soap/";

        /// <summary>The answer to a call Program does not answer itself; null when the stand-in does not know the operation.</summary>
        public static object Answer(Farm farm, string call, Func<string, string> a, Func<string, XElement> node, string webPath, string action)
        {
            switch (call)
            {
                case "dmf/GetSiteCollectionsFiltered":
                {
                    var sites = (XElement)Program.Answer(farm, "dmf/GetSiteCollections", a, node, webPath, action);
                    sites.Elements().Where(s => !Matches((string)s.Attribute("rootwebname"), a("sFilter")) ||
                        !(Farm.PathOf((string)s.Element("web").Attribute("siteaddress")).TrimStart('/') + "/").StartsWith(a("sURLFilter").Trim('/') + "/", StringComparison.OrdinalIgnoreCase) &&
                        a("sURLFilter").Trim('/') != "").Remove();
                    return sites;
                }
                case "dmf/GetFoldersFiltered":
                {
                    var folders = (XElement)Program.Answer(farm, "dmf/GetFolders", a, node, webPath, action);
                    folders.Elements().Where(f => !Matches((string)f.Attribute("title"), a("sFilter")) ||
                        ((string)f.Attribute("URL")).IndexOf(a("sURLFilter"), StringComparison.OrdinalIgnoreCase) < 0).Remove();
                    return folders;
                }
                case "dmf/GetListDetailsFromFileName":
                    return ListNode(farm, LibraryAt(farm, a("sFileName")), "List", XNamespace.None, false);
                case "dmf/GetListItemsFromFileNames":
                    return new XElement("items", (node("sFileNames")?.Parent.Elements() ?? Enumerable.Empty<XElement>()).Select(name =>
                    {
                        var library = farm.LibraryOf(Farm.PathOf(name.Value));
                        var item = library?.Item(library.Rel(Farm.PathOf(name.Value)));
                        return item == null ? new XElement("error", "File '" + name.Value + "' was not found.") : new XElement("row", Program.Row(library, item).Attributes());
                    }));
                case "dmf/Move":
                {
                    var (library, item) = farm.FileAt(a("sSourceFile"));
                    return Transfer(farm, library, item, a("sDestinationWeb").TrimEnd('/') + "/" + a("sDestinationDocLib").Trim('/') + "/" + a("sDestinationFile"), a("blnOverWrite"), true);
                }
                case "dmf/Copy":
                {
                    var library = LibraryAt(farm, a("sSourceWeb"));
                    var item = library.Items.FirstOrDefault(i => Guid.TryParse(a("sSourceFile"), out Guid id) && id == (Guid)i.Attribute("uniqueId"))
                        ?? library.Item(library.Rel(Farm.PathOf(a("sSourceFile")))) ?? throw new SoapFault("The file " + a("sSourceFile") + " does not exist.");
                    return Transfer(farm, library, item, a("sDestinationFile"), a("blnOverWrite"), false);
                }
                case "dmf/SetFileProperties":
                {
                    var library = farm.Libraries(farm.WebById(a("webID"))).FirstOrDefault(l => l.Is(a("ListName").Trim('{', '}')))
                        ?? throw new SoapFault("List '" + a("ListName") + "' does not exist.");
                    var item = library.Items.FirstOrDefault(i => (string)i.Attribute("id") == a("itemID")) ?? throw new SoapFault("Item " + a("itemID") + " does not exist.");
                    SetFields(item, node("xmlPropertyUpdates")?.Elements("property"));
                    if (a("checkIn") == "true" && item.Attribute("checkedOutTo") != null)
                    {
                        item.Attribute("checkedOutTo").Remove();
                        library.AddVersion(item, 1, "");
                    }
                    library.Save();
                    return new XElement("file", new XAttribute("ID", (int)item.Attribute("id")), new XAttribute("UniqueId", (string)item.Attribute("uniqueId")),
                        new XAttribute("Url", farm.Abs(library.FullPath(item))), new XAttribute("Version", (string)item.Elements("version").Last().Attribute("label")));
                }
                case "dmf/searchWithSortLocation":
                case "dmf/searchSharePointWithRefiners":
                case "dmf/searchSharePointWithRefinersAndSortingLocation":
                {
                    var rows = ((XElement)Program.Answer(farm, "dmf/searchSharePoint2", a, node, webPath, action)).Elements("SearchData")
                        .Where(r => a("location") == "" || Farm.Within(Farm.PathOf((string)r.Element("Path")), Farm.PathOf(a("location")))).ToList();
                    if (a("sort").StartsWith("write", StringComparison.OrdinalIgnoreCase))
                        rows = (a("sort").EndsWith("-") ? rows.OrderByDescending(r => (string)r.Element("Write")) : rows.OrderBy(r => (string)r.Element("Write"))).ToList();
                    int.TryParse(a("start"), out int start);
                    return new XElement("NewDataSet", new XAttribute("resultCount", rows.Count), new XAttribute("exactCount", "True"),
                        rows.Skip(start).Take(int.TryParse(a("count"), out int count) && count > 0 ? count : int.MaxValue));
                }
                case "dmf/SiteTreeQueryWithUniqueLibs":
                case "dmf/SiteTreeQueryWithUniqueLibsPaged":
                    return SiteTree(farm, a("sQuery"), a("sIncludeDocLibs"), call.EndsWith("Paged") ? int.Parse(a("startrow")) : -1);
                case "versions/RestoreVersion":
                case "versions/DeleteVersion":
                {
                    string url = a("fileName").Contains("://") || a("fileName").StartsWith("/") ? a("fileName") : webPath + "/" + a("fileName");
                    var (library, item) = farm.FileAt(url);
                    string label = a("fileVersion").TrimStart('@');
                    var version = item.Elements("version").FirstOrDefault(v => (string)v.Attribute("label") == label)
                        ?? throw new SoapFault("Version " + label + " of " + url + " does not exist.");
                    if (version == item.Elements("version").Last())
                        throw new SoapFault("Version " + label + " is the current version of " + url + ".");
                    string content = VersionFile(library, item, label);
                    if (call.EndsWith("DeleteVersion"))
                    {
                        version.Remove();
                        if (File.Exists(content))
                            File.Delete(content);
                    }
                    else
                    {
                        if (!File.Exists(content))
                            throw new SoapFault("The content of version " + label + " of " + url + " is not held.");
                        KeepVersion(library, item);
                        File.Copy(content, library.Local((string)item.Attribute("file")), true);
                        library.AddVersion(item, 1, "");
                    }
                    library.Save();
                    return Program.Answer(farm, "dmf/GetVersionData", name => url, node, webPath, action);
                }
                case "dmf/GetListDetailsFromURL":
                    return new XElement("listdetails", ListNode(farm, LibraryAt(farm, a("url")), "list", XNamespace.None, true));
                case "dmf/GetContentTypesByUrl":
                    return new XElement("contenttypes", ContentTypes(farm, LibraryAt(farm, a("sListsUrl"))).Select(ct =>
                        new XElement("contenttype", new XElement("id", (string)ct.Attribute("ID")), new XElement("schema", ct.ToString(SaveOptions.DisableFormatting)))));
                case "lists/GetList":
                    return ListNode(farm, ListNamed(farm, webPath, a("listName")), "List", Sp, false);
                case "lists/GetListContentTypes":
                {
                    var library = ListNamed(farm, webPath, a("listName"));
                    var types = ContentTypes(farm, library);
                    return new XElement(Sp + "ContentTypes", new XAttribute("ContentTypeOrder", string.Join(",", types.Select(ct => (string)ct.Attribute("ID")))),
                        types.Select(ct => new XElement(Sp + "ContentType", ct.Attributes(), new XAttribute("Scope", farm.Abs(library.Path)))));
                }
                default:
                    return null;
            }
        }

        private static bool Matches(string text, string filter) =>
            filter.Trim() == "" || filter.Split('|').Any(f => text.IndexOf(f.Trim().Trim('*', '"'), StringComparison.OrdinalIgnoreCase) >= 0);

        /// <summary>Where the content of a version of the file is: the file itself for its current version, else its library's _history.</summary>
        public static string VersionFile(Library library, XElement item, string label) =>
            label == (string)item.Elements("version").LastOrDefault()?.Attribute("label") ? library.Local((string)item.Attribute("file"))
                : Path.Combine(library.Dir, "_history", (string)item.Attribute("id"), label);

        /// <summary>Keeps the file's content as its current version's before it is overwritten (under a check-out: the checked-in one).</summary>
        public static void KeepVersion(Library library, XElement item)
        {
            string label = (string)item?.Elements("version").LastOrDefault()?.Attribute("label"), file = item == null ? null : library.Local((string)item.Attribute("file"));
            string kept = label == null ? null : Path.Combine(library.Dir, "_history", (string)item.Attribute("id"), label);
            if (kept == null || !File.Exists(file) || item.Attribute("checkedOutTo") != null && File.Exists(kept))
                return;
            Directory.CreateDirectory(Path.GetDirectoryName(kept));
            File.Copy(file, kept, true);
        }

        private static void SetFields(XElement item, IEnumerable<XElement> properties)
        {
            foreach (var property in properties ?? Enumerable.Empty<XElement>())
            {
                item.Elements("field").Where(f => (string)f.Attribute("name") == (string)property.Attribute("name")).Remove();
                item.AddFirst(new XElement("field", new XAttribute("name", (string)property.Attribute("name")), property.Value));
            }
        }

        /// <summary>
        /// Copies or moves a file to a path (its folder must exist), with its column values; an existing file there only with
        /// overwrite. A move within its library keeps the item (id, versions). Answers "Succeeded" or "Failed - " and why.
        /// </summary>
        private static string Transfer(Farm farm, Library from, XElement item, string destination, string overwrite, bool move)
        {
            string path = Farm.PathOf(destination), source = from.Local((string)item.Attribute("file"));
            var to = farm.LibraryOf(path);
            string rel = to?.Rel(path);
            if (string.Equals(path, from.FullPath(item), StringComparison.OrdinalIgnoreCase))
                return "Failed - The file cannot be " + (move ? "moved" : "copied") + " onto itself.";
            if (to == null || rel == "" || !Directory.Exists(to.Local(Library.Parent(rel))))
                return "Failed - The folder of " + destination + " does not exist.";
            if (to.Item(rel) != null && overwrite != "true")
                return "Failed - A file with the name " + rel + " already exists.";
            if (move && to.Path == from.Path)
            {
                File.Delete(to.Local(rel));
                File.Move(source, to.Local(rel));
                from.Items.Where(i => i != item && string.Equals((string)i.Attribute("file"), rel, StringComparison.OrdinalIgnoreCase)).Remove();
                item.SetAttributeValue("file", rel);
                from.Save();
                return "Succeeded";
            }
            byte[] data = File.ReadAllBytes(source);
            to.Upload(rel, data, item.Elements("field").Select(f => new XElement("property", new XAttribute("name", (string)f.Attribute("name")), f.Value)).ToList());
            if (move)
                File.Delete(source);
            return "Succeeded";
        }

        /// <summary>
        /// The site tree's search: site collections (STS_Site), sub-sites (STS_Web) and, with sIncludeDocLibs, libraries
        /// (STS_List_DocumentLibrary) whose title holds the query, each once; paged: ten from startRow.
        /// </summary>
        private static XElement SiteTree(Farm farm, string query, string includeLibraries, int startRow)
        {
            XElement Data(string contentClass, string title, string path, string template) => new XElement("SearchData", new XElement("CONTENTCLASS", contentClass),
                new XElement("TITLE", title), new XElement("URL", farm.Abs(path)), new XElement("PATH", farm.Abs(path)), new XElement("WEBTEMPLATE", template));
            var rows = new List<XElement>();
            foreach (var web in farm.Webs())
            {
                if (Matches(web.Title, query))
                    rows.Add(Data(web.Parent == null ? "STS_Site" : "STS_Web", web.Title, web.Path, "STS"));
                if (string.Equals(includeLibraries, "true", StringComparison.OrdinalIgnoreCase))
                    rows.AddRange(farm.Libraries(web).Where(l => Matches(l.Title, query)).Select(l => Data("STS_List_DocumentLibrary", l.Title, l.Path, "")));
            }
            return new XElement("NewDataSet", new XAttribute("totalrows", rows.Count), startRow < 0 ? rows : rows.Skip(startRow).Take(10));
        }

        /// <summary>The library holding the URL (the library's own, a folder's or a file's); a fault when there is none.</summary>
        public static Library LibraryAt(Farm farm, string url) =>
            farm.LibraryOf(Farm.PathOf(url)) ?? throw new SoapFault("List does not exist. There is no list at " + url + ".");

        /// <summary>A web's library by title, folder name or id (with or without braces), as the Lists service takes it.</summary>
        public static Library ListNamed(Farm farm, string webPath, string listName)
        {
            var web = farm.WebOf(webPath);
            return (web == null ? null : farm.Libraries(web).FirstOrDefault(l => l.Is(listName.Trim('{', '}'))))
                ?? throw new SoapFault("List does not exist. The page you selected contains a list that does not exist. It may have been deleted by another user.");
        }

        /// <summary>The columns of a library: Title and every column one of its items holds a value in.</summary>
        private static IEnumerable<XElement> Fields(Library library) =>
            new[] { "Title" }.Concat(library.Items.SelectMany(i => i.Elements("field")).Select(f => (string)f.Attribute("name")))
                .Distinct(StringComparer.OrdinalIgnoreCase).Select(name => new XElement("Field", new XAttribute("ID", Farm.IdOf("field" + name).ToString("B")),
                    new XAttribute("Name", name), new XAttribute("StaticName", name), new XAttribute("DisplayName", name), new XAttribute("Type", "Text")));

        /// <summary>
        /// The list as Lists.GetList gives it (ID, Title, versioning and folder flags, its web, Fields) and, for the DMF server
        /// service's list details, also under the names the service reads (name, id, siteid, webid, serverrelativeurl, cansave...).
        /// </summary>
        private static XElement ListNode(Farm farm, Library library, string name, XNamespace ns, bool details)
        {
            var list = new XElement(ns + name, new XAttribute("ID", library.Id.ToString("B")), new XAttribute("Name", library.Id.ToString("B")),
                new XAttribute("Title", library.Title), new XAttribute("Description", (string)library.Meta.Attribute("description") ?? ""),
                new XAttribute("ServerTemplate", "101"), new XAttribute("BaseType", "1"), new XAttribute("RootFolder", library.Path),
                new XAttribute("WebFullUrl", library.Web.Path == "" ? "/" : library.Web.Path), new XAttribute("WebId", library.Web.Id.ToString("B")),
                new XAttribute("EnableVersioning", "True"), new XAttribute("EnableMinorVersion", "True"), new XAttribute("EnableModeration", "False"),
                new XAttribute("EnableFolderCreation", "True"), new XAttribute("RequireCheckout", "False"), new XAttribute("ItemCount", library.Items.Count()),
                new XElement(ns + "Fields", Fields(library).Select(f => new XElement(ns + f.Name.LocalName, f.Attributes()))));
            if (details)
                list.Add(new XAttribute("name", library.Title), new XAttribute("description", (string)library.Meta.Attribute("description") ?? ""),
                    new XAttribute("id", library.Id), new XAttribute("siteid", library.Web.Site.Id), new XAttribute("webid", library.Web.Id),
                    new XAttribute("children", library.Items.Count(i => Library.Parent((string)i.Attribute("file")) == "")),
                    new XAttribute("serverrelativeurl", library.Path), new XAttribute("defaultview", "All Documents"), new XAttribute("cansave", "true"),
                    new XAttribute("requirecheckout", "false"), new XAttribute("enableminorversions", "true"), new XAttribute("hasdocumentsetcontenttype", "false"),
                    new XAttribute("enablefoldercreation", "true"), new XAttribute("enablemoderation", "false"), new XAttribute("enableversioning", "true"));
            return list;
        }

        /// <summary>The library's content types as schemas: Document (0x0101..., with the library's columns) and Folder (0x0120...).</summary>
        private static List<XElement> ContentTypes(Farm farm, Library library)
        {
            string suffix = "00" + library.Id.ToString("N").ToUpperInvariant();
            return new List<XElement>
            {
                new XElement("ContentType", new XAttribute("ID", "0x0101" + suffix), new XAttribute("Name", "Document"),
                    new XAttribute("Description", "Create a new document."), new XAttribute("Version", "0"), new XElement("Fields", Fields(library))),
                new XElement("ContentType", new XAttribute("ID", "0x0120" + suffix), new XAttribute("Name", "Folder"),
                    new XAttribute("Description", "Create a new folder."), new XAttribute("Version", "0"), new XElement("Fields", Fields(library).Take(1))),
            };
        }
    }
}
