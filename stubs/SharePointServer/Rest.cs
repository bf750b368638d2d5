// Part of the stand-in for a SharePoint server with the vendor's server add-on (see Program.cs): SharePoint's REST API
// (<web>/_api/...) as the local service's jobs use it on the non-lite path, answered as odata=nometadata JSON from the data
// folder: the form digest (contextinfo), the site and web, a library (Lists(guid'..'), GetList(@v); its schema and fields) with its views, fields,
// root folder and RenderListDataAsStream rows (column values, a folder's items; the view's scope, CAML Where, group-by counts and drill-down),
// a file or folder by path (GetFileByServerRelativePath / ...Url, GetFolderBy...) with its list item, ValidateUpdateListItem (column values;
// FileLeafRef renames), Recycle() (into the library's _recycle) and UndoCheckout(), folders/addUsingPath, the web's libraries
// and sub-webs (Lists, WebInfos), search/query over sites, webs and libraries, the current user (the farm's one), regional
// settings (en-US) and HubSites (the site collections marked hub, by $filter).
// A library's views are its _list.xml's <view title=".." fields="a,b" query=".." default="true"/>, else "All Documents";
// its fields are the built-in ones and the columns its items hold. Any other resource gets 404, as a server answers it.
// A request that accepts application/atom+xml gets the same answer as an ATOM entry (or feed).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Web.Script.Serialization;
using System.Xml;
using System.Xml.Linq;

namespace SharePointServer
{
    internal static class Rest
    {
        private static readonly JavaScriptSerializer Json = new JavaScriptSerializer { MaxJsonLength = int.MaxValue };
        private static readonly Dictionary<string, object> FullMask = new Dictionary<string, object> { ["High"] = 2147483647, ["Low"] = 4294967295 };

        /// <summary>Built-in fields (internal name, display name, type) every library has.</summary>
        private static readonly string[][] BuiltIn =
        {
            new[] { "ID", "ID", "Counter" }, new[] { "DocIcon", "Type", "Computed" }, new[] { "LinkFilename", "Name", "Computed" },
            new[] { "FileLeafRef", "Name", "File" }, new[] { "FileRef", "URL Path", "Lookup" }, new[] { "FSObjType", "Item Type", "Lookup" },
            new[] { "Title", "Title", "Text" }, new[] { "Modified", "Modified", "DateTime" }, new[] { "Editor", "Modified By", "User" },
            new[] { "ContentType", "Content Type", "Computed" }, new[] { "CheckoutUser", "Checked Out To", "User" }, new[] { "_UIVersionString", "Version", "Text" },
        };

        /// <summary>Answers one request to <web>/_api/...; false when it is none.</summary>
        public static bool Handle(Farm farm, HttpListenerContext context, string path)
        {
            int at = path.IndexOf("/_api/", StringComparison.OrdinalIgnoreCase);
            if (at < 0)
                return false;
            string api = path.Substring(at + "/_api/".Length).TrimEnd('/'), post = context.Request.HttpMethod == "POST" ? new StreamReader(context.Request.InputStream).ReadToEnd() : null;
            var web = farm.WebOf(path.Substring(0, at));
            string Arg(string name) => Regex.Replace(context.Request.QueryString[name] ?? "", "^'(.*)'$", "$1").Replace("''", "'");
            object answer = Answer(farm, web, api, Arg, post == null ? null : Json.DeserializeObject(post == "" ? "{}" : post) as Dictionary<string, object>);
            var response = context.Response;
            if (answer == null)
            {
                response.StatusCode = 404;
                answer = new Dictionary<string, object> { ["odata.error"] = new Dictionary<string, object> { ["code"] = "-1, Microsoft.SharePoint.Client.ResourceNotFoundException",
                    ["message"] = new Dictionary<string, object> { ["lang"] = "en-US", ["value"] = "Cannot find resource for the request " + api + "." } } };
            }
            bool atom = response.StatusCode != 404 && (context.Request.Headers["Accept"] ?? "").Contains("application/atom+xml");
            byte[] data = Encoding.UTF8.GetBytes(atom ? Atom(answer).ToString(SaveOptions.DisableFormatting) : Json.Serialize(answer));
            response.ContentType = atom ? "application/atom+xml;type=entry;charset=utf-8" : "application/json;odata=nometadata;charset=utf-8";
            response.ContentLength64 = data.Length;
            response.OutputStream.Write(data, 0, data.Length);
            return true;
        }

        private static readonly XNamespace AtomNs = "http://www.w3.org/2005/Atom", D = "http://schemas.microsoft.com/ado/2007/08/dataservices", M = D.NamespaceName + "/metadata";

        /// <summary>An answer in the ATOM form a client asking for application/atom+xml reads: an entry whose simple values are
        /// d: properties (first, so that they are the entry's first properties) and whose objects (lists of objects) are links
        /// with an inline entry (feed); a "value" list is a feed.</summary>
        private static XElement Atom(object answer)
        {
            bool Nested(object v) => v is Dictionary<string, object> || v is IEnumerable<Dictionary<string, object>>;
            XElement Entry(Dictionary<string, object> values) => new XElement(AtomNs + "entry",
                new XElement(AtomNs + "content", new XAttribute("type", "application/xml"), new XElement(M + "properties", values.Where(v => !Nested(v.Value)).Select(v =>
                    new XElement(D + XmlConvert.EncodeLocalName(v.Key), v.Value is string || v.Value == null ? (string)v.Value : v.Value is bool b ? (b ? "true" : "false")
                        : v.Value is System.Collections.IEnumerable e ? string.Join(",", e.Cast<object>()) : Convert.ToString(v.Value, System.Globalization.CultureInfo.InvariantCulture))))),
                values.Where(v => Nested(v.Value)).Select(v => new XElement(AtomNs + "link", new XAttribute("rel", D.NamespaceName + "/related/" + v.Key), new XAttribute("title", v.Key),
                    new XElement(M + "inline", v.Value is Dictionary<string, object> one ? Entry(one) : Feed((IEnumerable<Dictionary<string, object>>)v.Value)))));
            XElement Feed(IEnumerable<Dictionary<string, object>> entries) => new XElement(AtomNs + "feed", entries.Select(Entry));
            var dictionary = answer as Dictionary<string, object> ?? new Dictionary<string, object>();
            XElement root = dictionary.Count == 1 && dictionary.TryGetValue("value", out object list) && list is IEnumerable<object> items
                ? Feed(items.OfType<Dictionary<string, object>>()) : Entry(dictionary);
            root.Add(new XAttribute(XNamespace.Xmlns + "d", D), new XAttribute(XNamespace.Xmlns + "m", M));
            return root;
        }

        private static object Answer(Farm farm, Web web, string api, Func<string, string> arg, Dictionary<string, object> body)
        {
            Match m;
            if (api.Equals("search/query", StringComparison.OrdinalIgnoreCase)) // these two also at the root, where no web is
                return Search(farm, arg("querytext"), int.TryParse(arg("rowlimit"), out int limit) ? limit : 500, int.TryParse(arg("startRow"), out int start) ? start : 0);
            if (api.Equals("HubSites", StringComparison.OrdinalIgnoreCase) || api.Equals("HubSites/GetById", StringComparison.OrdinalIgnoreCase))
            {
                var hubs = farm.Webs().Where(w => w.Hub).Select(w => new Dictionary<string, object> { ["ID"] = w.Id, ["ParentHubSiteId"] = Guid.Empty, ["SiteId"] = w.Id.ToString(),
                    ["SiteUrl"] = farm.Abs(w.Path), ["Title"] = w.Title, ["Description"] = w.Description }).Where(h => MeetsFilter(arg("$filter"), h)).ToList();
                return api.Contains("/") ? hubs.FirstOrDefault(h => h["ID"].ToString() == arg("hubSiteId")) : new Dictionary<string, object> { ["value"] = hubs };
            }
            if (web == null)
                return null;
            if (api.Equals("contextinfo", StringComparison.OrdinalIgnoreCase) && body != null)
                return new Dictionary<string, object> { ["FormDigestTimeoutSeconds"] = 1800, ["FormDigestValue"] = "0x" + Guid.NewGuid().ToString("N").ToUpperInvariant() + "," + DateTime.UtcNow.ToString("dd MMM yyyy HH:mm:ss") + " -0000",
                    ["LibraryVersion"] = "16.0.0.0", ["SiteFullUrl"] = farm.Abs(web.Site.Path), ["WebFullUrl"] = farm.Abs(web.Path) };
            if (api.Equals("site", StringComparison.OrdinalIgnoreCase))
                return new Dictionary<string, object> { ["Id"] = web.Site.Id, ["Url"] = farm.Abs(web.Site.Path), ["HubSiteId"] = web.Site.Hub ? web.Site.Id : Guid.Empty,
                    ["CurrentChangeToken"] = Token(web.Site.Id), ["RootWeb"] = Web(farm, web.Site) };
            if (api.Equals("web", StringComparison.OrdinalIgnoreCase))
                return Web(farm, web);
            if (api.Equals("web/currentuser", StringComparison.OrdinalIgnoreCase))
                return new Dictionary<string, object> { ["Id"] = 1, ["LoginName"] = Farm.User, ["Title"] = Farm.UserName, ["Email"] = "", ["UserPrincipalName"] = "" };
            if (api.Equals("web/RegionalSettings", StringComparison.OrdinalIgnoreCase))
                return new Dictionary<string, object> { ["LocaleId"] = 1033, ["Time24"] = false };
            if (api.Equals("web/Lists", StringComparison.OrdinalIgnoreCase))
                return new Dictionary<string, object> { ["value"] = farm.Libraries(web).Select(l => ListPart(farm, l, "", arg, null)) };
            if (api.Equals("web/WebInfos", StringComparison.OrdinalIgnoreCase) || api.Equals("web/webs", StringComparison.OrdinalIgnoreCase))
                return new Dictionary<string, object> { ["value"] = farm.Webs().Where(w => w.Parent?.Path == web.Path).Select(w => Web(farm, w)) };
            if ((m = Regex.Match(api, @"^web/(?:lists\(guid'(?<id>[^']+)'\)|getlist\(@v\)|getlistusingpath\(decodedurl=@v\))(?<rest>/.*)?$", RegexOptions.IgnoreCase)).Success)
            {
                var library = m.Groups["id"].Success ? farm.Libraries(web).FirstOrDefault(l => l.Is(m.Groups["id"].Value)) : farm.LibraryOf(Farm.PathOf(arg("@v")));
                return library == null ? null : ListPart(farm, library, m.Groups["rest"].Value.ToLowerInvariant(), arg, body);
            }
            if ((m = Regex.Match(api, @"^web/getf(?:ile|older)byserverrelative(?:url\(@v\)|path\(decodedurl=@v\))(?<rest>/.*)?$", RegexOptions.IgnoreCase)).Success)
            {
                string path = Farm.PathOf(arg("@v"));
                var library = farm.LibraryOf(path);
                var item = library?.Item(library.Rel(path));
                return item == null ? null : ItemPart(farm, library, item, m.Groups["rest"].Value.ToLowerInvariant(), body);
            }
            if (Regex.IsMatch(api, @"^web/folders/add(?:usingpath)?\(", RegexOptions.IgnoreCase) && body != null)
            {
                string path = Farm.PathOf(arg("@v"));
                var library = farm.LibraryOf(path);
                if (library == null || library.Rel(path) == "" || !library.Rel(path).Split('/').All(Farm.Visible) || !Directory.Exists(library.Local(Library.Parent(library.Rel(path)))))
                    return null;
                Directory.CreateDirectory(library.Local(library.Rel(path)));
                library = farm.LibraryOf(path); // its item is made as the library is read again
                return Folder(farm, library, library.Item(library.Rel(path)));
            }
            return null;
        }

        /// <summary>
        /// search/query over the farm's site collections (STS_Site), webs (STS_Web) and libraries (STS_List_DocumentLibrary): the
        /// KQL's terms (Prop:"value", a closing * matching a prefix, Path and ParentLink the URLs below; Prop<>value), all of
        /// them (AND or a space) or one of a bracketed group (OR).
        /// </summary>
        private static object Search(Farm farm, string kql, int limit, int start)
        {
            var documents = new List<Dictionary<string, string>>();
            foreach (var web in farm.Webs())
            {
                var d = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase) { ["Title"] = web.Title, ["Description"] = web.Description, ["OriginalPath"] = farm.Abs(web.Path),
                    ["SiteId"] = web.Site.Id.ToString(), ["WebId"] = web.Id.ToString(), ["WebTemplate"] = "STS", ["ParentLink"] = web.Parent == null ? "" : farm.Abs(web.Parent.Path) };
                documents.Add(new Dictionary<string, string>(d, StringComparer.OrdinalIgnoreCase) { ["contentclass"] = web.Parent == null ? "STS_Site" : "STS_Web" });
                documents.AddRange(farm.Libraries(web).Select(l => new Dictionary<string, string>(d, StringComparer.OrdinalIgnoreCase)
                    { ["contentclass"] = "STS_List_DocumentLibrary", ["Title"] = l.Title, ["OriginalPath"] = farm.Abs(l.Path), ["ParentLink"] = farm.Abs(web.Path) }));
            }
            foreach (var d in documents)
                d["Path"] = d["OriginalPath"];
            bool Term(Dictionary<string, string> d, Match t)
            {
                string value = t.Groups[3].Value.Trim('"'), actual = d.TryGetValue(t.Groups[1].Value, out string v) ? v : null;
                bool url = t.Groups[1].Value.Equals("Path", StringComparison.OrdinalIgnoreCase) || t.Groups[1].Value.Equals("ParentLink", StringComparison.OrdinalIgnoreCase);
                bool match = actual != null && (value.EndsWith("*") ? actual.StartsWith(value.TrimEnd('*'), StringComparison.OrdinalIgnoreCase)
                    : url && t.Groups[1].Value.Equals("Path", StringComparison.OrdinalIgnoreCase) ? Farm.Within(actual, value.TrimEnd('/')) : actual.Equals(value, StringComparison.OrdinalIgnoreCase));
                return t.Groups[2].Value == "<>" ? !match : match;
            }
            const string term = @"(\w+)(:|<>|=)(""[^""]*""|[^\s()]+)";
            var clauses = Regex.Matches(kql, @"\(([^)]*)\)|" + term).Cast<Match>().ToList();
            var found = documents.Where(d => clauses.All(c => c.Groups[1].Success ? Regex.Matches(c.Groups[1].Value, term).Cast<Match>().Any(t => Term(d, t)) : Term(d, Regex.Match(c.Value, term)))).ToList();
            var rows = found.Skip(start).Take(limit).Select(d => new Dictionary<string, object> { ["Cells"] = d.Select(p => new Dictionary<string, object> { ["Key"] = p.Key, ["Value"] = p.Value, ["ValueType"] = "Edm.String" }) });
            return new Dictionary<string, object> { ["ElapsedTime"] = 0, ["PrimaryQueryResult"] = new Dictionary<string, object> { ["RelevantResults"] = new Dictionary<string, object>
                { ["TotalRows"] = found.Count, ["TotalRowsIncludingDuplicates"] = found.Count, ["RowCount"] = rows.Count(), ["Table"] = new Dictionary<string, object> { ["Rows"] = rows } } } };
        }

        /// <summary>Whether an entry meets an OData $filter of the forms the service sends: bracketed parts joined by "and", each met
        /// by one of its terms (Name eq guid'..', substringof('..',Name) eq true); no filter keeps it.</summary>
        private static bool MeetsFilter(string filter, Dictionary<string, object> entry)
        {
            string Value(string name) => entry.TryGetValue(name, out object v) ? Convert.ToString(v) : "";
            return Regex.Split(filter, @"\)\s+and\s+\(").All(part =>
            {
                var terms = Regex.Matches(part, @"(\w+) eq guid'([^']*)'|substringof\('((?:[^']|'')*)',(\w+)\)").Cast<Match>().ToList();
                return terms.Count == 0 || terms.Any(t => t.Groups[1].Success ? Value(t.Groups[1].Value).Equals(t.Groups[2].Value, StringComparison.OrdinalIgnoreCase)
                    : Value(t.Groups[4].Value).IndexOf(t.Groups[3].Value.Replace("''", "'"), StringComparison.OrdinalIgnoreCase) >= 0);
            });
        }

        private static Dictionary<string, object> Token(Guid id) => new Dictionary<string, object> { ["StringValue"] = "1;1;" + id + ";" + DateTime.UtcNow.Ticks + ";1" };

        private static Dictionary<string, object> Web(Farm farm, Web web) => new Dictionary<string, object>
        {
            ["Id"] = web.Id, ["Title"] = web.Title, ["Description"] = web.Description, ["Url"] = farm.Abs(web.Path), ["ServerRelativeUrl"] = web.Path == "" ? "/" : web.Path,
            ["WebTemplate"] = "STS", ["EffectiveBasePermissions"] = FullMask, ["CurrentChangeToken"] = Token(web.Id),
        };

        /// <summary>The library's views: those its _list.xml holds, else All Documents with the columns its items hold.</summary>
        private static List<Dictionary<string, object>> Views(Library library)
        {
            var views = library.Meta.Elements("view").ToList();
            if (views.Count == 0)
                views.Add(new XElement("view", new XAttribute("title", "All Documents"), new XAttribute("default", "true"),
                    new XAttribute("fields", string.Join(",", new[] { "DocIcon", "LinkFilename", "Modified", "Editor" }.Concat(Columns(library))))));
            return views.Select((v, index) => new Dictionary<string, object>
            {
                ["Id"] = Farm.IdOf("view" + library.Path + (string)v.Attribute("title")), ["Title"] = (string)v.Attribute("title"), ["BaseViewId"] = index + 1,
                ["DefaultView"] = (bool?)v.Attribute("default") ?? false, ["PersonalView"] = false, ["Hidden"] = false, ["TabularView"] = true, ["Paged"] = true, ["RowLimit"] = 30,
                ["Scope"] = 0, ["ViewQuery"] = (string)v.Attribute("query") ?? "<OrderBy><FieldRef Name=\"FileLeafRef\" /></OrderBy>",
                ["ServerRelativeUrl"] = library.Path + "/Forms/" + (string)v.Attribute("title") + ".aspx",
                ["ViewFields"] = new Dictionary<string, object> { ["Items"] = ((string)v.Attribute("fields") ?? "LinkFilename").Split(','), ["SchemaXml"] = "" },
            }).ToList();
        }

        /// <summary>The names of the columns the library's items hold.</summary>
        private static IEnumerable<string> Columns(Library library) =>
            new[] { "Title" }.Concat(library.Items.SelectMany(i => i.Elements("field")).Select(f => (string)f.Attribute("name"))).Distinct(StringComparer.OrdinalIgnoreCase);

        private static IEnumerable<Dictionary<string, object>> Fields(Library library) =>
            BuiltIn.Concat(Columns(library).Where(c => !BuiltIn.Any(b => b[0] == c)).Select(c => new[] { c, c, "Text" })).Select(f => new Dictionary<string, object>
            {
                ["Id"] = Farm.IdOf("field" + f[0]), ["InternalName"] = f[0], ["StaticName"] = f[0], ["Title"] = f[1], ["TypeAsString"] = f[2], ["Hidden"] = false,
                ["ReadOnlyField"] = f[2] != "Text" && f[2] != "File", ["Sealed"] = false, ["Indexed"] = false,
            });

        private static object ListPart(Farm farm, Library library, string rest, Func<string, string> arg, Dictionary<string, object> body)
        {
            var views = Views(library);
            var defaultView = views.FirstOrDefault(v => (bool)v["DefaultView"]) ?? views[0];
            switch (rest)
            {
                case "":
                    return new Dictionary<string, object>
                    {
                        ["Id"] = library.Id, ["Title"] = library.Title, ["Description"] = (string)library.Meta.Attribute("description") ?? "", ["BaseTemplate"] = 101, ["BaseType"] = 1,
                        ["ItemCount"] = library.Items.Count(), ["EnableFolderCreation"] = true, ["EnableVersioning"] = true, ["EnableMinorVersions"] = true, ["ForceCheckout"] = false,
                        ["Hidden"] = false, ["EffectiveBasePermissions"] = FullMask, ["CurrentChangeToken"] = Token(library.Id), ["DefaultView"] = defaultView,
                        ["DefaultViewUrl"] = defaultView["ServerRelativeUrl"], ["ParentWeb"] = Web(farm, library.Web), ["RootFolder"] = RootFolder(library),
                        ["Fields"] = new Dictionary<string, object> { ["results"] = Fields(library) },
                        ["SchemaXml"] = new XElement("List", new XAttribute("ID", library.Id.ToString("B")), new XAttribute("Title", library.Title), new XAttribute("ServerTemplate", 101),
                            new XElement("Fields", Fields(library).Select(f => new XElement("Field", new XAttribute("ID", ((Guid)f["Id"]).ToString("B")), new XAttribute("Name", f["InternalName"]),
                                new XAttribute("StaticName", f["StaticName"]), new XAttribute("DisplayName", f["Title"]), new XAttribute("Type", f["TypeAsString"]))))).ToString(SaveOptions.DisableFormatting),
                    };
                case "/views":
                    return new Dictionary<string, object> { ["value"] = views };
                case "/defaultview":
                    return defaultView;
                case "/views/getbytitle(@t)":
                    return views.FirstOrDefault(v => string.Equals((string)v["Title"], arg("@t"), StringComparison.OrdinalIgnoreCase));
                case "/fields":
                    return new Dictionary<string, object> { ["value"] = Fields(library) };
                case "/rootfolder":
                    return RootFolder(library);
                case "/rootfolder/properties":
                    return RootFolder(library)["Properties"];
                case "/renderlistdataasstream":
                    return body == null ? null : Render(farm, library, arg, body);
                default:
                    return null;
            }
        }

        private static Dictionary<string, object> RootFolder(Library library) => new Dictionary<string, object>
        {
            ["ServerRelativeUrl"] = library.Path, ["Name"] = Path.GetFileName(library.Dir), ["Exists"] = true,
            ["Properties"] = new Dictionary<string, object> { ["vti_x005f_foldersubfolderitemcount"] = library.Items.Count(i => library.IsFolder(i) && !((string)i.Attribute("file")).Contains('/')),
                ["vti_x005f_folderitemcount"] = library.Items.Count(i => !((string)i.Attribute("file")).Contains('/')), ["vti_x005f_listname"] = library.Id.ToString("B") },
        };

        /// <summary>
        /// RenderListDataAsStream: the items of the folder (parameters.FolderServerRelativeUrl, else RootFolder in the query,
        /// else the library's root) as rows of their field values, folders first, then by name.
        /// </summary>
        private static object Render(Farm farm, Library library, Func<string, string> arg, Dictionary<string, object> body)
        {
            var parameters = body.TryGetValue("parameters", out object p) ? (Dictionary<string, object>)p : new Dictionary<string, object>();
            string folder = parameters.TryGetValue("FolderServerRelativeUrl", out object f) && f is string fs && fs != "" ? fs : arg("RootFolder");
            folder = folder == "" ? "" : library.Rel(Farm.PathOf(folder));
            var view = parameters.TryGetValue("ViewXml", out object x) && x is string xml && xml != "" ? XElement.Parse(xml) : new XElement("View");
            string scope = (string)view.Attribute("Scope") ?? "";
            var rows = library.Items.Where(i => scope.StartsWith("Recursive") ? folder == "" || Farm.Within((string)i.Attribute("file"), folder) && (string)i.Attribute("file") != folder
                    : Library.Parent((string)i.Attribute("file")) == folder).Where(i => scope != "Recursive" && scope != "FilesOnly" || !library.IsFolder(i))
                .OrderBy(i => library.IsFolder(i) ? 0 : 1).ThenBy(i => (string)i.Attribute("file"), StringComparer.OrdinalIgnoreCase).Select(i => Row(library, i))
                .Where(r => Meets(view.Element("Query")?.Element("Where")?.Elements().FirstOrDefault(), r)).ToList();
            // a group-by: a drill-down (GroupString=;#value;# or ;#outer;#inner;#) keeps the rows of that group; a collapsed one gives one row
            // per group with the counts of its outer group (<field>.COUNT.group) and of itself (<inner field>.COUNT.group2), as group headers
            // and filter choices ask for them
            var groupBy = view.Descendants("GroupBy").FirstOrDefault();
            var names = groupBy?.Elements("FieldRef").Select(r => (string)r.Attribute("Name")).ToList() ?? new List<string>();
            string Value(Dictionary<string, object> r, string name) => r.TryGetValue(name, out object v) ? v as string ?? Json.Serialize(v) : "";
            string Key(Dictionary<string, object> r) => string.Join(";#", names.Select(n => Value(r, n)));
            var all = rows;
            if (names.Count > 0 && arg("GroupString") != "")
                rows = rows.Where(r => Key(r) == Regex.Replace(arg("GroupString"), "^;#|;#$", "")).ToList();
            else if (names.Count > 0 && (string)groupBy.Attribute("Collapse") == "TRUE")
                rows = rows.GroupBy(Key).Select(g =>
                {
                    g.First()[names[0] + ".COUNT.group"] = all.Count(r => Value(r, names[0]) == Value(g.First(), names[0])).ToString();
                    if (names.Count > 1)
                        g.First()[names[1] + ".COUNT.group2"] = g.Count().ToString();
                    return g.First();
                }).ToList();
            return new Dictionary<string, object>
            {
                ["ListData"] = new Dictionary<string, object> { ["Row"] = rows, ["FirstRow"] = 1, ["LastRow"] = rows.Count, ["RowLimit"] = Math.Max(rows.Count, 1), ["NextHref"] = "", ["PrevHref"] = "" },
                ["AllowCreateFolder"] = true,
            };
        }

        /// <summary>Whether a row meets the view's CAML condition (And, Or, Eq, Neq, Lt, Leq, Gt, Geq, Contains, BeginsWith, IsNull,
        /// IsNotNull; numbers compared as numbers); no condition, or one of another kind, keeps the row.</summary>
        private static bool Meets(XElement condition, Dictionary<string, object> row)
        {
            string op = condition?.Name.LocalName;
            if (op == "And" || op == "Or")
                return op == "And" ? condition.Elements().All(c => Meets(c, row)) : condition.Elements().Any(c => Meets(c, row));
            string name = (string)condition?.Element("FieldRef")?.Attribute("Name") ?? "", wanted = (string)condition?.Element("Value") ?? "";
            string value = row.TryGetValue(name, out object v) ? v as string ?? (v == null ? null : Json.Serialize(v)) : null;
            int order = double.TryParse(value, out double a) && double.TryParse(wanted, out double b) ? a.CompareTo(b) : string.Compare(value, wanted, StringComparison.OrdinalIgnoreCase);
            switch (op)
            {
                case "Eq": return value != null && order == 0;
                case "Neq": return order != 0;
                case "Lt": return value != null && order < 0;
                case "Leq": return value != null && order <= 0;
                case "Gt": return value != null && order > 0;
                case "Geq": return value != null && order >= 0;
                case "Contains": return value?.IndexOf(wanted, StringComparison.OrdinalIgnoreCase) >= 0;
                case "BeginsWith": return value?.StartsWith(wanted, StringComparison.OrdinalIgnoreCase) == true;
                case "IsNull": return string.IsNullOrEmpty(value);
                case "IsNotNull": return !string.IsNullOrEmpty(value);
                default: return true;
            }
        }

        /// <summary>An item's field values as RenderListDataAsStream and ListItemAllFields give them (strings; folders without file fields).</summary>
        private static Dictionary<string, object> Row(Library library, XElement item)
        {
            string id = (string)item.Attribute("id"), path = library.FullPath(item);
            bool folder = library.IsFolder(item);
            var last = item.Elements("version").LastOrDefault();
            var row = new Dictionary<string, object>
            {
                ["ID"] = id, ["UniqueId"] = "{" + (string)item.Attribute("uniqueId") + "}", ["FileRef"] = path, ["FileLeafRef"] = Path.GetFileName(path),
                ["FileDirRef"] = path.Substring(0, path.LastIndexOf('/')), ["FSObjType"] = folder ? "1" : "0", ["ContentType"] = folder ? "Folder" : "Document",
                ["ContentTypeId"] = folder ? "0x0120" : "0x0101", ["Editor"] = new[] { new Dictionary<string, object> { ["id"] = "1", ["title"] = Farm.UserName } },
            };
            if (!folder)
            {
                row["Modified"] = (string)last?.Attribute("created");
                row["_UIVersionString"] = (string)last?.Attribute("label");
                row["File_x0020_Type"] = Path.GetExtension(path).TrimStart('.');
                if (item.Attribute("checkedOutTo") != null)
                    row["CheckoutUser"] = new[] { new Dictionary<string, object> { ["id"] = "1", ["title"] = Farm.UserName } };
            }
            foreach (var field in item.Elements("field"))
                row[(string)field.Attribute("name")] = field.Value;
            return row;
        }

        private static Dictionary<string, object> Folder(Farm farm, Library library, XElement item) => new Dictionary<string, object>
        {
            ["Name"] = Path.GetFileName((string)item.Attribute("file")), ["ServerRelativeUrl"] = library.FullPath(item), ["Exists"] = true, ["UniqueId"] = (string)item.Attribute("uniqueId"),
            ["ItemCount"] = library.Items.Count(i => Library.Parent((string)i.Attribute("file")) == (string)item.Attribute("file")),
            ["ListItemAllFields"] = new Dictionary<string, object> { ["Id"] = (int)item.Attribute("id"), ["ID"] = (int)item.Attribute("id") },
        };

        /// <summary>A file or folder by path: itself, its list item, the item's list, column updates, recycling, discarding the check-out.</summary>
        private static object ItemPart(Farm farm, Library library, XElement item, string rest, Dictionary<string, object> body)
        {
            bool folder = library.IsFolder(item);
            switch (rest)
            {
                case "":
                    if (folder)
                        return Folder(farm, library, item);
                    var last = item.Elements("version").Last();
                    return new Dictionary<string, object>
                    {
                        ["Name"] = Path.GetFileName((string)item.Attribute("file")), ["ServerRelativeUrl"] = library.FullPath(item), ["Exists"] = true, ["UniqueId"] = (string)item.Attribute("uniqueId"),
                        ["Length"] = new FileInfo(library.Local((string)item.Attribute("file"))).Length.ToString(), ["UIVersionLabel"] = (string)last.Attribute("label"),
                        ["TimeLastModified"] = (string)last.Attribute("created"), ["CheckInComment"] = (string)last.Attribute("comments"), ["CheckOutType"] = item.Attribute("checkedOutTo") == null ? 2 : 0,
                    };
                case "/listitemallfields":
                    var row = Row(library, item);
                    row["Id"] = (int)item.Attribute("id");
                    row["ID"] = (int)item.Attribute("id");
                    row["UniqueId"] = (string)item.Attribute("uniqueId");
                    row["FSObjType"] = folder ? 1 : 0;
                    row["EffectiveBasePermissions"] = FullMask;
                    row["ParentList"] = new Dictionary<string, object> { ["Id"] = library.Id, ["ID"] = library.Id };
                    return row;
                case "/listitemallfields/parentlist":
                    return new Dictionary<string, object> { ["Id"] = library.Id, ["ID"] = library.Id };
                case "/listitemallfields/validateupdatelistitem()":
                    return body == null ? null : Update(library, item, body);
                case "/recycle()":
                    if (body == null)
                        return null;
                    string bin = Path.Combine(library.Dir, "_recycle", (string)item.Attribute("uniqueId")), source = library.Local((string)item.Attribute("file"));
                    Directory.CreateDirectory(bin);
                    if (folder)
                        Directory.Move(source, Path.Combine(bin, Path.GetFileName(source)));
                    else
                        File.Move(source, Path.Combine(bin, Path.GetFileName(source)));
                    new Library(farm, library.Web, library.Dir); // drops the gone items from _list.xml
                    return new Dictionary<string, object> { ["value"] = (string)item.Attribute("uniqueId") };
                case "/undocheckout()":
                    if (body == null || folder)
                        return null;
                    item.Attribute("checkedOutTo")?.Remove();
                    string kept = Path.Combine(library.Dir, "_history", (string)item.Attribute("id"), (string)item.Elements("version").Last().Attribute("label"));
                    if (File.Exists(kept)) // what was saved under the check-out goes: the checked-in content is back
                        File.Copy(kept, library.Local((string)item.Attribute("file")), true);
                    library.Save();
                    return new Dictionary<string, object> { ["odata.null"] = true };
                default:
                    return null;
            }
        }

        /// <summary>ValidateUpdateListItem: sets each formValue as a column value; FileLeafRef renames the file or folder in its folder.</summary>
        private static object Update(Library library, XElement item, Dictionary<string, object> body)
        {
            var results = new List<Dictionary<string, object>>();
            foreach (Dictionary<string, object> value in body.TryGetValue("formValues", out object v) ? (object[])v : new object[0])
            {
                string name = (string)value["FieldName"], text = value.TryGetValue("FieldValue", out object t) ? (string)t ?? "" : "", error = null;
                if (name == "FileLeafRef")
                {
                    string old = (string)item.Attribute("file"), rel = (Library.Parent(old) == "" ? "" : Library.Parent(old) + "/") + text;
                    if (!Farm.Visible(text) || text.Contains('/') || library.Item(rel) != null)
                        error = "The file or folder name \"" + text + "\" is not valid or is taken.";
                    else
                    {
                        if (library.IsFolder(item))
                            Directory.Move(library.Local(old), library.Local(rel));
                        else
                            File.Move(library.Local(old), library.Local(rel));
                        foreach (var moved in library.Items.Where(i => Farm.Within((string)i.Attribute("file"), old)))
                            moved.SetAttributeValue("file", rel + ((string)moved.Attribute("file")).Substring(old.Length));
                    }
                }
                else
                {
                    item.Elements("field").Where(f => (string)f.Attribute("name") == name).Remove();
                    item.AddFirst(new XElement("field", new XAttribute("name", name), text));
                }
                results.Add(new Dictionary<string, object> { ["FieldName"] = name, ["FieldValue"] = text, ["HasException"] = error != null, ["ErrorMessage"] = error, ["ItemId"] = (int)item.Attribute("id") });
            }
            library.Save();
            return new Dictionary<string, object> { ["value"] = results };
        }
    }
}
