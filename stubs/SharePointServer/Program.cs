// Stand-in for a SharePoint server (on-premises) with the vendor's server add-on installed, a host that is not rebuilt
// here. One small program on http://127.0.0.1:<port>/ that holds site collections, webs, libraries, folders and files
// with their versions and column values in the data folder it is given (see Farm.cs), and answers, from what it holds,
// the SOAP 1.1 calls (document/literal) that the local service's SharePoint jobs send on the non-lite path: the DMF
// server service (_vti_bin/lornelorservice.asmx, LorneLorServiceMOSS.asmx: DMF.MessageServiceMOSS), SharePoint's
// authentication, Webs, Lists and Versions services (the operations beyond browsing, check-out / in and upload in
// SharePointSoap.cs), SharePoint's REST API (_api, Rest.cs), plain GETs of files (with their ETag) and their earlier versions (_vti_history), and
// PUTs of files (DocumentPut.cs). Callers are taken as signed in (Windows). The farm-licence operations always refuse; any other
// operation gets ASP.NET's answer for an unknown SOAPAction, any other REST resource 404 and any other non-GET request 405.
// Run: mono SharePointServer.exe <data folder> [port]   (or the port in SHAREPOINT_STANDIN_PORT; default 53500)
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web;
using System.Xml;
using System.Xml.Linq;

namespace SharePointServer
{
    internal static class Program
    {
        private static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/", Sp = "http://schemas.microsoft.com/sharepoint/soap/",
            Rs = "urn:schemas-microsoft-com:rowset", Z = "#RowsetSchema";

        private static int Main(string[] args)
        {
            if (args.Length < 1 || !Directory.Exists(args[0]))
            {
                Console.Error.WriteLine("usage: SharePointServer.exe <data folder> [port]");
                return 1;
            }
            string port = args.Length > 1 ? args[1] : Environment.GetEnvironmentVariable("SHAREPOINT_STANDIN_PORT") ?? "53500";
            var farm = new Farm(Path.GetFullPath(args[0]));
            var listener = new HttpListener();
            listener.Prefixes.Add("http://+:" + port + "/"); // any host name: also one routed here through a proxy (a SharePoint Online name)
            listener.Start();
            Console.WriteLine("SharePoint stand-in on http://127.0.0.1:" + port + "/ holding " + farm.Root);
            while (true)
            {
                var context = listener.GetContext();
                ThreadPool.QueueUserWorkItem(_ => Handle(farm, context));
            }
        }

        private static void Handle(Farm farm, HttpListenerContext context)
        {
            var response = context.Response;
            try
            {
                string path = Uri.UnescapeDataString(context.Request.Url.AbsolutePath);
                lock (farm)
                {
                    Console.WriteLine(context.Request.HttpMethod + " " + context.Request.Url.PathAndQuery + " " + context.Request.Headers["SOAPAction"]);
                    farm.BaseUrl = context.Request.Url.Scheme + "://" + (context.Request.Headers["Host"] ?? context.Request.Url.Authority); // as the caller named it (through a proxy too)
                    if (ClientService.Answer(farm, context, path)) return; // CSOM: client.svc, sites.asmx's form digest (ClientService.cs)
                    if (context.Request.HttpMethod == "POST" && path.EndsWith(".asmx", StringComparison.OrdinalIgnoreCase))
                    {
                        Call(farm, context, path);
                    }
                    else if (Rest.Handle(farm, context, path))
                    {
                        // REST: <web>/_api/... (Rest.cs)
                    }
                    else if (context.Request.HttpMethod == "PUT")
                    {
                        DocumentPut.Handle(farm, context, path);
                    }
                    else if (context.Request.HttpMethod == "GET" && !path.EndsWith("/_layouts/authenticate.aspx", StringComparison.OrdinalIgnoreCase))
                    {
                        // a file's content, or an earlier version's (<web>/_vti_history/<major * 512 + minor>/<file>); the sign-in page and OPTIONS just answer 200
                        var history = Regex.Match(path, @"^(.*?)/_vti_history/(\d+)(/.*)$");
                        string file = history.Success ? history.Groups[1].Value + history.Groups[3].Value : path;
                        var library = farm.LibraryOf(Farm.PathOf(file));
                        string rel = library?.Rel(Farm.PathOf(file));
                        if (history.Success && library?.Item(rel) != null)
                            rel = SharePointSoap.VersionFile(library, library.Item(rel), int.Parse(history.Groups[2].Value) / 512 + "." + int.Parse(history.Groups[2].Value) % 512).Substring(library.Dir.Length + 1);
                        if (rel != null && File.Exists(library.Local(rel)) && (history.Success || rel.Split('/').All(Farm.Visible)))
                        {
                            // the current file with its ETag, and "not modified" to a request that names that ETag
                            if (!history.Success)
                                response.Headers["ETag"] = Library.ETag(library.Item(rel));
                            if (!history.Success && context.Request.Headers["If-None-Match"] == response.Headers["ETag"])
                                response.StatusCode = 304;
                            else
                                Write(response, "application/octet-stream", File.ReadAllBytes(library.Local(rel)));
                        }
                        else
                            response.StatusCode = 404;
                    }
                    else if (context.Request.HttpMethod != "GET" && context.Request.HttpMethod != "OPTIONS" && !path.EndsWith("/_vti_bin/client.svc/ProcessQuery", StringComparison.OrdinalIgnoreCase))
                    {
                        // a request to no service the stand-in knows: a server refuses it
                        response.StatusCode = 405;
                    }
                }
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex);
                try { response.StatusCode = 500; } catch (ObjectDisposedException) { } // a request HttpListener already refused (411)
            }
            finally
            {
                try { response.Close(); } catch (Exception) { }
            }
        }

        private static void Write(HttpListenerResponse response, string contentType, byte[] data)
        {
            response.ContentType = contentType;
            response.ContentLength64 = data.Length;
            response.OutputStream.Write(data, 0, data.Length);
        }

        /// <summary>One SOAP call: the operation named by the SOAPAction, its arguments the elements of the body's call element.</summary>
        private static void Call(Farm farm, HttpListenerContext context, string path)
        {
            string action = (context.Request.Headers["SOAPAction"] ?? "").Trim('"');
            string operation = action.Substring(action.LastIndexOf('/') + 1);
            var call = XDocument.Load(context.Request.InputStream).Root.Element(Soap + "Body").Elements().First();
            string service = Path.GetFileName(path).ToLowerInvariant();
            service = service.StartsWith("lornelorservice") ? "dmf" : service.Replace(".asmx", "");
            string webPath = path.Contains("/_vti_bin/") ? path.Substring(0, path.IndexOf("/_vti_bin/", StringComparison.Ordinal)) : "";
            string A(string name) => call.Elements().FirstOrDefault(e => e.Name.LocalName == name)?.Value ?? "";
            XElement Node(string name) => call.Elements().FirstOrDefault(e => e.Name.LocalName == name)?.Elements().FirstOrDefault();

            object result;
            try
            {
                result = Answer(farm, service + "/" + operation, A, Node, webPath, action);
            }
            catch (SoapFault fault)
            {
                Console.WriteLine("  fault: " + fault.Message);
                context.Response.StatusCode = 500;
                WriteEnvelope(context.Response, new XElement(Soap + "Fault", new XElement("faultcode", "soap:Server"), new XElement("faultstring", fault.Message),
                    new XElement("detail", new XElement(Sp + "errorstring", fault.Message))));
                return;
            }
            WriteEnvelope(context.Response, new XElement(call.Name.Namespace + (operation + "Response"), new XElement(call.Name.Namespace + (operation + "Result"), result)));
        }

        private static void WriteEnvelope(HttpListenerResponse response, XElement content)
        {
            var envelope = new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap.NamespaceName), new XElement(Soap + "Body", content));
            Write(response, "text/xml; charset=utf-8", Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"utf-8\"?>" + envelope.ToString(SaveOptions.DisableFormatting)));
        }

        internal static object Answer(Farm farm, string call, Func<string, string> a, Func<string, XElement> node, string webPath, string action)
        {
            switch (call)
            {
                case "authentication/Mode":
                    return "Windows";
                case "webs/WebUrlFromPageUrl":
                    return farm.Abs((farm.WebOf(Farm.PathOf(a("pageUrl"))) ?? throw new SoapFault("The page " + a("pageUrl") + " is in no web.")).Path);
                case "lists/GetListItems":
                    return ListItems(farm, webPath, a("listName"), node("queryOptions"), a("rowLimit"));
                case "dmf/GetSiteCollections":
                    return new XElement("sitecollections", farm.Webs().Where(w => w.Parent == null).Select(site => new XElement("sitecollection",
                        new XAttribute("siteid", site.Id), new XAttribute("rootwebid", site.Id), new XAttribute("rootwebname", site.Title),
                        new XAttribute("description", site.Description), WebNode(farm, site, "web"))));
                case "dmf/GetChildrenOfCurrentWeb":
                case "dmf/GetChildrenOfCurrentWebFiltered":
                    return Children(farm, farm.WebById(a("sWebID")), a("sFilterText"), a("sURLFilter"), a("contentClassFiltersCsv"));
                case "dmf/GetFolders":
                    return Folders(farm, a);
                case "dmf/UploadFile":
                {
                    string file = Farm.PathOf(a("sFileURL").Contains("/") ? a("sFileURL") : a("sFolderURL").TrimEnd('/') + "/" + a("sFileURL"));
                    var library = farm.LibraryOf(file);
                    if (library == null || !library.Is(a("sListName")))
                        throw new SoapFault("List '" + a("sListName") + "' does not exist at " + a("sFolderURL") + ".");
                    var item = library.Upload(library.Rel(file), Convert.FromBase64String(a("FileData")), node("xmlPropertyUpdates")?.Elements("property") ?? Enumerable.Empty<XElement>());
                    return new XElement("file", new XAttribute("ID", (int)item.Attribute("id")), new XAttribute("UniqueId", (string)item.Attribute("uniqueId")),
                        new XAttribute("Url", farm.Abs(file)), new XAttribute("Version", (string)item.Elements("version").Last().Attribute("label")));
                }
                case "dmf/CheckOut":
                {
                    var (library, item) = farm.FileAt(a("URL"));
                    string owner = (string)item.Attribute("checkedOutTo");
                    if (owner != null && owner != Farm.User)
                        throw new SoapFault("The file " + a("URL") + " is checked out to " + owner + ".");
                    item.SetAttributeValue("checkedOutTo", Farm.User);
                    library.Save();
                    return "The file is checked out to " + Farm.User + ".";
                }
                case "dmf/CheckIn":
                case "dmf/CheckIn2":
                {
                    var (library, item) = farm.FileAt(a("URL"));
                    if (item.Attribute("checkedOutTo") == null)
                        throw new SoapFault("The file " + a("URL") + " is not checked out.");
                    item.Attribute("checkedOutTo").Remove();
                    library.AddVersion(item, call.EndsWith("2") ? int.Parse(a("checkInType")) : 0, a("Comment"));
                    library.Save();
                    return "";
                }
                case "dmf/GetVersionData":
                    return Versions(farm, a("pathToFile"));
                case "dmf/searchSharePoint2":
                    return Search(farm, a("siteURL"), a("sql"));
                case "dmf/GetFolderItemDetails":
                {
                    string path = Farm.PathOf(a("folderUrl"));
                    var library = farm.LibraryOf(path);
                    var item = library?.Item(library.Rel(path));
                    if (item == null || !library.IsFolder(item))
                        throw new SoapFault("The folder " + a("folderUrl") + " does not exist.");
                    return Row(library, item);
                }
                case "dmf/GetFarmLicence":
                case "dmf/CheckLicencesForFarm":
                case "dmf/IsFarmLicensed":
                    throw new SoapFault("This farm holds no licence.");
                default:
                    return SharePointSoap.Answer(farm, call, a, node, webPath, action)
                        ?? throw new SoapFault("Server did not recognize the value of HTTP Header SOAPAction: " + action + ".");
            }
        }

        private static int CountOf(Library library, string folder) => library.Items.Count(i => Library.Parent((string)i.Attribute("file")) == folder);

        private static XElement WebNode(Farm farm, Web web, string name) => new XElement(name, new XAttribute("nicesitename", web.Title),
            new XAttribute("webid", web.Id), new XAttribute("siteaddress", farm.Abs(web.Path)), new XAttribute("description", web.Description),
            new XAttribute("children", farm.Libraries(web).Count() + farm.Webs().Count(w => w.Parent?.Path == web.Path)));

        /// <summary>The web's libraries (doclib) and sub-webs (web), by content class (STS_List_*, STS_Web), title and URL.</summary>
        private static XElement Children(Farm farm, Web web, string filter, string urlFilter, string classes)
        {
            bool Match(string title, string path) => title.IndexOf(filter, StringComparison.OrdinalIgnoreCase) >= 0 && path.IndexOf(urlFilter, StringComparison.OrdinalIgnoreCase) >= 0;
            var children = new XElement("children");
            if (classes == "" || classes.Contains("STS_List"))
                children.Add(farm.Libraries(web).Where(l => Match(l.Title, l.Path)).Select(l => new XElement("doclib", new XAttribute("Title", l.Title),
                    new XAttribute("Id", l.Id), new XAttribute("AbsUrl", farm.Abs(l.Path)), new XAttribute("BaseTemplate", "101"),
                    new XAttribute("Description", (string)l.Meta.Attribute("description") ?? ""), new XAttribute("Children", CountOf(l, "")))));
            if (classes == "" || classes.Contains("STS_Web"))
                children.Add(farm.Webs().Where(w => w.Parent?.Path == web.Path && Match(w.Title, w.Path)).Select(w => WebNode(farm, w, "web")));
            return children;
        }

        /// <summary>The sub-folders of a library's folder (sFolderURL, else sFolderGuid, else sFolderID, else the root folder).</summary>
        private static XElement Folders(Farm farm, Func<string, string> a)
        {
            var library = farm.Libraries(farm.WebById(a("sWebID"))).FirstOrDefault(l => l.Is(a("sDocumentLibraryID")))
                ?? throw new SoapFault("List '" + a("sDocumentLibraryID") + "' does not exist.");
            var parent = a("sFolderURL") != "" ? library.Item(library.Rel(Farm.PathOf(a("sFolderURL"))))
                : library.Items.FirstOrDefault(i => a("sFolderGuid") != "" && Guid.Parse(a("sFolderGuid")) == (Guid)i.Attribute("uniqueId") || (string)i.Attribute("id") == a("sFolderID"));
            string folder = (string)parent?.Attribute("file") ?? "";
            return new XElement("folders", library.Items.Where(i => library.IsFolder(i) && Library.Parent((string)i.Attribute("file")) == folder).Select(i =>
                new XElement("folder", new XAttribute("title", Path.GetFileName((string)i.Attribute("file"))), new XAttribute("guid", (string)i.Attribute("uniqueId")),
                    new XAttribute("id", (string)i.Attribute("id")), new XAttribute("URL", library.FullPath(i)), new XAttribute("absurl", farm.Abs(library.FullPath(i))))));
        }

        /// <summary>Lists.GetListItems: the items of a folder (QueryOptions/Folder, else the root folder) as rs:data rows.</summary>
        private static XElement ListItems(Farm farm, string webPath, string listName, XElement queryOptions, string rowLimit)
        {
            var web = farm.WebOf(webPath);
            var library = web == null ? null : farm.Libraries(web).FirstOrDefault(l => l.Is(listName.Trim('{', '}')));
            if (library == null)
                throw new SoapFault("List does not exist. The page you selected contains a list that does not exist. It may have been deleted by another user.");
            string folder = queryOptions?.Element(Sp + "Folder")?.Value ?? queryOptions?.Element("Folder")?.Value;
            folder = string.IsNullOrEmpty(folder) ? "" : library.Rel(Farm.PathOf(folder.StartsWith("/") || folder.Contains("://") ? folder : "/" + folder));
            var items = library.Items.Where(i => Library.Parent((string)i.Attribute("file")) == folder)
                .Take(int.TryParse(rowLimit, out int limit) && limit > 0 ? limit : int.MaxValue).ToList();
            return new XElement(Sp + "listitems", new XAttribute(XNamespace.Xmlns + "rs", Rs.NamespaceName), new XAttribute(XNamespace.Xmlns + "z", Z.NamespaceName),
                new XElement(Rs + "data", new XAttribute("ItemCount", items.Count), items.Select(i => Row(library, i))));
        }

        internal static XElement Row(Library library, XElement item)
        {
            string id = (string)item.Attribute("id"), path = library.FullPath(item);
            bool folder = library.IsFolder(item);
            var versions = item.Elements("version").ToList();
            var row = new XElement(Z + "row", new XAttribute("ows_ID", id), new XAttribute("ows_FileLeafRef", id + ";#" + Path.GetFileName(path)),
                new XAttribute("ows_FileRef", id + ";#" + path.TrimStart('/')), new XAttribute("ows_FSObjType", id + ";#" + (folder ? 1 : 0)),
                new XAttribute("ows_UniqueId", id + ";#{" + (string)item.Attribute("uniqueId") + "}"), new XAttribute("ows_ContentType", folder ? "Folder" : "Document"),
                new XAttribute("ows_Editor", "1;#" + Farm.UserName));
            if (!folder)
            {
                row.Add(new XAttribute("ows_Modified", DateTime.Parse((string)versions.Last().Attribute("created")).ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss")),
                    new XAttribute("ows__UIVersionString", (string)versions.Last().Attribute("label")),
                    new XAttribute("ows_File_x0020_Size", id + ";#" + new FileInfo(library.Local((string)item.Attribute("file"))).Length));
                if (item.Attribute("checkedOutTo") != null)
                    row.Add(new XAttribute("ows_CheckoutUser", "1;#" + Farm.UserName));
            }
            foreach (var field in item.Elements("field"))
                row.SetAttributeValue("ows_" + XmlConvert.EncodeLocalName((string)field.Attribute("name")), field.Value);
            return row;
        }

        /// <summary>The file's versions, newest (current, "@") first, as SharePoint's Versions service gives them.</summary>
        private static XElement Versions(Farm farm, string url)
        {
            var (library, item) = farm.FileAt(url);
            return new XElement(Sp + "results", new XElement(Sp + "list", new XAttribute("id", library.Id.ToString("B"))),
                new XElement(Sp + "versioning", new XAttribute("enabled", "1")),
                new XElement(Sp + "settings", new XAttribute("url", farm.Abs(library.Web.Path) + "/_layouts/LstSetng.aspx?List=" + library.Id.ToString("B"))),
                item.Elements("version").Reverse().Select((v, index) =>
                {
                    string label = (string)v.Attribute("label");
                    string[] number = label.Split('.');
                    string history = library.Web.Path + "/_vti_history/" + (int.Parse(number[0]) * 512 + int.Parse(number[1])) + library.FullPath(item).Substring(library.Web.Path.Length);
                    return new XElement(Sp + "result", new XAttribute("version", (index == 0 ? "@" : "") + label),
                        new XAttribute("url", farm.Abs(index == 0 ? library.FullPath(item) : history)),
                        new XAttribute("created", (string)v.Attribute("created")), new XAttribute("createdRaw", (string)v.Attribute("created")),
                        new XAttribute("createdBy", (string)v.Attribute("by")), new XAttribute("createdByName", Farm.UserName),
                        new XAttribute("size", (string)v.Attribute("size")), new XAttribute("comments", (string)v.Attribute("comments")));
                }));
        }

        /// <summary>
        /// A full-text SQL query (SELECT .. FROM Scope() WHERE .. ORDER BY .., alone or in a query packet) over the files of the
        /// site collections at or below siteURL: the WHERE clause is evaluated as a DataTable filter, CONTAINS / FREETEXT
        /// matching each word anywhere in the property (DEFAULTPROPERTIES: name, title and column values), "SITE" = 'url' the
        /// files below url. Answers Results with one SearchData per file.
        /// </summary>
        private static XElement Search(Farm farm, string siteUrl, string sql)
        {
            if (sql.TrimStart().StartsWith("<"))
                sql = XElement.Parse(sql).Descendants().First(e => e.Name.LocalName == "QueryText").Value;
            var parts = Regex.Match(sql, @"\bWHERE\s+(.*?)(?:\s+ORDER\s+BY\s+(.*))?$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            string where = Regex.Replace(parts.Groups[1].Value, @"\b(CONTAINS|FREETEXT)\s*\(\s*(?:(""[^""]+""|\w+)\s*,\s*)?'((?:[^']|'')*)'\s*\)", m =>
            {
                string column = m.Groups[2].Value.Trim('"');
                column = column == "" || column.Equals("DEFAULTPROPERTIES", StringComparison.OrdinalIgnoreCase) || column == "*" ? "DefaultProperties" : column;
                var words = Regex.Split(m.Groups[3].Value.Replace("''", "'"), @"[\s""*]+").Where(w => w != "" && !Regex.IsMatch(w, "^(AND|OR|NOT|NEAR)$", RegexOptions.IgnoreCase));
                return "(" + string.Join(" AND ", words.Select(w => "[" + column + "] LIKE '%" + w.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]") + "%'").DefaultIfEmpty("1 = 1")) + ")";
            }, RegexOptions.IgnoreCase);
            where = Regex.Replace(where, @"""SITE""\s*=\s*'((?:[^']|'')*)'", m => "[Path] LIKE '" + m.Groups[1].Value.TrimEnd('/') + "/%'", RegexOptions.IgnoreCase);
            string Columns(string text) => Regex.Replace(text, @"'(?:[^']|'')*'|""([^""]+)""", m => m.Groups[1].Success ? "[" + m.Groups[1].Value + "]" : m.Value);
            where = Columns(where);
            string order = Columns(parts.Groups[2].Value);

            var table = new DataTable();
            foreach (Match column in Regex.Matches(where + " " + order + " [DefaultProperties]", @"\[([^\]]+)\]"))
                if (!table.Columns.Contains(column.Groups[1].Value))
                    table.Columns.Add(column.Groups[1].Value);
            string scope = Farm.PathOf(siteUrl);
            var webs = farm.Webs();
            foreach (var site in webs.Where(w => w.Parent == null && (Farm.Within(w.Path, scope) || Farm.Within(scope, w.Path))))
            foreach (var web in webs.Where(w => w.Site == site))
            foreach (var library in farm.Libraries(web))
            foreach (var item in library.Items.Where(i => !library.IsFolder(i) && Farm.Within(library.FullPath(i), scope)))
            {
                string path = library.FullPath(item);
                var values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
                {
                    ["Title"] = Path.GetFileNameWithoutExtension(path), ["FileName"] = Path.GetFileName(path), ["Path"] = farm.Abs(path),
                    ["FileExtension"] = Path.GetExtension(path).TrimStart('.'), ["IsDocument"] = "1", ["SPWebUrl"] = farm.Abs(web.Path),
                    ["SiteName"] = farm.Abs(site.Path), ["ListId"] = library.Id.ToString(), ["UniqueId"] = (string)item.Attribute("uniqueId"),
                    ["ListItemID"] = (string)item.Attribute("id"), ["Write"] = (string)item.Elements("version").Last().Attribute("created"),
                    ["Author"] = Farm.UserName, ["Size"] = new FileInfo(library.Local((string)item.Attribute("file"))).Length.ToString(),
                };
                foreach (var field in item.Elements("field"))
                    values[(string)field.Attribute("name")] = field.Value;
                values["DefaultProperties"] = string.Join(" ", values.Values);
                foreach (var pair in values.Where(p => !table.Columns.Contains(p.Key)))
                    table.Columns.Add(pair.Key);
                var row = table.NewRow();
                foreach (var pair in values)
                    row[pair.Key] = pair.Value;
                table.Rows.Add(row);
            }
            DataRow[] rows;
            try
            {
                rows = table.Select(where, Regex.IsMatch(order, @"\[Rank\]", RegexOptions.IgnoreCase) ? "" : order);
            }
            catch (Exception ex) when (ex is EvaluateException || ex is SyntaxErrorException)
            {
                throw new SoapFault("Your query is malformed: " + ex.Message);
            }
            return new XElement("Results", new XAttribute("TotalRows", rows.Length), new XAttribute("IsTotalRowsExact", "True"),
                rows.Select(r => new XElement("SearchData", table.Columns.Cast<DataColumn>().Where(c => c.ColumnName != "DefaultProperties" && r[c] is string)
                    .Select(c => new XElement(XmlConvert.EncodeLocalName(c.ColumnName), r[c])))));
        }
    }
}
