// Part of the stand-in for SharePoint CSOM search (not served here): the documents of a farm as search sees them (one per
// site, web, list, folder and file, with their managed properties) and the matching of keyword-query text (KQL: words,
// "phrases", property:value, property=value, property<>value, a trailing * for a prefix, AND / OR / NOT / -, brackets).
// A bare word is looked for in names, titles and column values.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace Microsoft.SharePoint.Client.Search.Query
{
    internal static class FarmSearch
    {
        /// <summary>The key of a document's searchable text (names, titles, column values), not a managed property.</summary>
        public const string Text = "\u0001text";

        public static IEnumerable<Dictionary<string, object>> Documents(IEnumerable<Site> sites)
        {
            foreach (Site site in sites)
            foreach (Web web in site.AllWebs())
            {
                string server = new Uri(web.Url).GetLeftPart(UriPartial.Authority);
                Dictionary<string, object> Document(string contentClass, string title, string path, string name) => new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
                {
                    ["ContentClass"] = contentClass, ["Title"] = title, ["Path"] = path, ["Filename"] = name, ["SiteName"] = web.Url, ["SPWebUrl"] = web.Url, ["WebId"] = web.Id.ToString(),
                    ["SiteId"] = site.Id.ToString(), ["WebTemplate"] = web.WebTemplate, [Text] = title + " " + name,
                };
                yield return Document(web == site.RootWeb ? "STS_Site" : "STS_Web", web.Title, web.Url, null);
                foreach (List list in web.Lists)
                {
                    bool library = list.BaseType == BaseType.DocumentLibrary;
                    string listUrl = server + list.RootFolder.ServerRelativeUrl;
                    Dictionary<string, object> listDocument = Document(library ? "STS_List_DocumentLibrary" : "STS_List", list.Title, listUrl + (library ? "/Forms/AllItems.aspx" : string.Empty), null);
                    listDocument["ListId"] = list.Id.ToString();
                    listDocument["ListUrl"] = listUrl;
                    yield return listDocument;
                    foreach (Folder folder in list.RootFolder.AllFolders())
                    {
                        if (folder != list.RootFolder)
                        {
                            yield return Item(Document(library ? "STS_ListItem_DocumentLibrary" : "STS_ListItem_GenericList", folder.Name, server + folder.ServerRelativeUrl, folder.Name),
                                list, listUrl, server + folder.ParentFolder?.ServerRelativeUrl, folder.ItemIfMade, folder.UniqueId, true);
                        }
                        foreach (File file in folder.Files)
                        {
                            Dictionary<string, object> document = Item(Document("STS_ListItem_DocumentLibrary", System.IO.Path.GetFileNameWithoutExtension(file.Name), server + file.ServerRelativeUrl, file.Name),
                                list, listUrl, server + folder.ServerRelativeUrl, file.ItemIfMade, file.UniqueId, false);
                            document["FileExtension"] = System.IO.Path.GetExtension(file.Name).TrimStart('.');
                            document["Size"] = file.Length;
                            document["LastModifiedTime"] = file.TimeLastModified;
                            yield return document;
                        }
                    }
                }
            }
        }

        /// <summary>A folder's or file's document: its item's column values (its Title over the name's) and place.</summary>
        private static Dictionary<string, object> Item(Dictionary<string, object> document, List list, string listUrl, string parentUrl, ListItem item, Guid uniqueId, bool folder)
        {
            document["IsContainer"] = folder;
            document["IsDocument"] = !folder;
            document["ParentLink"] = parentUrl;
            document["ListId"] = list.Id.ToString();
            document["ListUrl"] = listUrl;
            document["UniqueId"] = uniqueId.ToString();
            document["ListItemID"] = item?.Id;
            document["ContentTypeId"] = item?.ContentType?.StringId ?? (folder ? "0x0120" : "0x0101");
            document["ContentType"] = item?.ContentType?.Name ?? (folder ? "Folder" : "Document");
            foreach (KeyValuePair<string, string> value in item?.FieldValuesAsText.FieldValues ?? new Dictionary<string, string>())
            {
                if (!string.IsNullOrEmpty(value.Value) && (!document.ContainsKey(value.Key) || value.Key == "Title"))
                {
                    document[value.Key] = value.Value;
                }
                document[Text] += " " + value.Value;
            }
            return document;
        }

        /// <summary>The test of a document against the query text; an empty text matches everything.</summary>
        public static Func<Dictionary<string, object>, bool> Matcher(string queryText)
        {
            List<string> tokens = Regex.Matches(queryText ?? string.Empty, @"\(|\)|[^\s()""]*""[^""]*""|[^\s()]+").Cast<Match>().Select(m => m.Value).ToList();
            int position = 0;
            Func<Dictionary<string, object>, bool> Or()
            {
                Func<Dictionary<string, object>, bool> left = And();
                while (position < tokens.Count && tokens[position] == "OR")
                {
                    position++;
                    Func<Dictionary<string, object>, bool> first = left, second = And();
                    left = d => first(d) || second(d);
                }
                return left;
            }
            Func<Dictionary<string, object>, bool> And()
            {
                Func<Dictionary<string, object>, bool> left = Not();
                while (position < tokens.Count && tokens[position] != "OR" && tokens[position] != ")")
                {
                    position += tokens[position] == "AND" ? 1 : 0;
                    Func<Dictionary<string, object>, bool> first = left, second = Not();
                    left = d => first(d) && second(d);
                }
                return left;
            }
            Func<Dictionary<string, object>, bool> Not()
            {
                if (position < tokens.Count && (tokens[position] == "NOT" || tokens[position].StartsWith("-") && tokens[position].Length > 1))
                {
                    if (tokens[position] == "NOT")
                        position++;
                    else
                        tokens[position] = tokens[position].Substring(1);
                    Func<Dictionary<string, object>, bool> negated = Not();
                    return d => !negated(d);
                }
                return Primary();
            }
            Func<Dictionary<string, object>, bool> Primary()
            {
                if (position >= tokens.Count)
                {
                    return d => true;
                }
                string token = tokens[position++];
                if (token == "(")
                {
                    Func<Dictionary<string, object>, bool> inner = Or();
                    position += position < tokens.Count && tokens[position] == ")" ? 1 : 0;
                    return inner;
                }
                return Term(token);
            }
            Func<Dictionary<string, object>, bool> all = tokens.Count == 0 ? d => true : Or();
            while (position < tokens.Count)
            {
                // a stray ")" is passed over; what follows narrows the match
                position++;
                Func<Dictionary<string, object>, bool> first = all, second = position < tokens.Count ? Or() : d => true;
                all = d => first(d) && second(d);
            }
            return all;
        }

        private static Func<Dictionary<string, object>, bool> Term(string token)
        {
            Match restriction = Regex.Match(token, @"^(\w+)(:|<>|=)(.*)$");
            string value = (restriction.Success ? restriction.Groups[3].Value : token).Trim('"');
            bool prefix = value.EndsWith("*");
            Regex words = new Regex(@"(?<!\w)" + Regex.Escape(value.TrimEnd('*')) + (prefix ? string.Empty : @"(?!\w)"), RegexOptions.IgnoreCase);
            if (!restriction.Success)
            {
                return d => words.IsMatch(Convert.ToString(d[Text]));
            }
            string property = restriction.Groups[1].Value, operation = restriction.Groups[2].Value;
            return d =>
            {
                string text = d.TryGetValue(property, out object found) ? Convert.ToString(found) : null;
                return operation == ":" ? text != null && words.IsMatch(text)
                    : string.Equals(text, value, StringComparison.OrdinalIgnoreCase) == (operation == "=");
            };
        }
    }
}
