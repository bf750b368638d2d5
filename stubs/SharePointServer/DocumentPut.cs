// Part of the SharePoint stand-in (see Program.cs): a file PUT to its address, as Office saves a document into a library.
// The file is written (a new version, unless it is checked out; refused with 412 where its If-Match / If-None-Match
// condition fails) and, as SharePoint promotes an Office file's properties,
// its Title and the columns in its properties part (<p:properties><documentManagement>) become the item's column values.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Packaging;
using System.Linq;
using System.Net;
using System.Xml.Linq;

namespace SharePointServer
{
    internal static class DocumentPut
    {
        private static readonly XNamespace Properties = "http://schemas.microsoft.com/office/2006/metadata/properties";

        public static void Handle(Farm farm, HttpListenerContext context, string path)
        {
            var library = farm.LibraryOf(Farm.PathOf(path));
            if (library == null)
            {
                context.Response.StatusCode = 404;
                return;
            }
            // as SharePoint: If-Match must name the file's current ETag (or "*" an existing file), If-None-Match must not
            var item = library.Item(library.Rel(Farm.PathOf(path)));
            string current = item == null || library.IsFolder(item) ? null : Library.ETag(item);
            string ifMatch = context.Request.Headers["If-Match"], ifNoneMatch = context.Request.Headers["If-None-Match"];
            if (!string.IsNullOrEmpty(ifMatch) && (current == null || ifMatch != "*" && ifMatch != current) ||
                !string.IsNullOrEmpty(ifNoneMatch) && current != null && (ifNoneMatch == "*" || ifNoneMatch == current))
            {
                context.Response.StatusCode = 412;
                return;
            }
            var data = new MemoryStream();
            context.Request.InputStream.CopyTo(data);
            try
            {
                item = library.Upload(library.Rel(Farm.PathOf(path)), data.ToArray(), Promoted(data));
                context.Response.Headers["ETag"] = Library.ETag(item);
                context.Response.StatusCode = 201;
            }
            catch (SoapFault fault)
            {
                Console.WriteLine("  refused: " + fault.Message);
                context.Response.StatusCode = 409;
            }
        }

        /// <summary>The properties of an Open XML package as &lt;property name=".."&gt; elements; none for other files.</summary>
        private static List<XElement> Promoted(Stream data)
        {
            var properties = new List<XElement>();
            try
            {
                using (var package = Package.Open(data, FileMode.Open, FileAccess.Read))
                {
                    if (!string.IsNullOrEmpty(package.PackageProperties.Title))
                        properties.Add(new XElement("property", new XAttribute("name", "Title"), package.PackageProperties.Title));
                    foreach (var part in package.GetParts().Where(p => p.Uri.OriginalString.StartsWith("/customXml/", StringComparison.OrdinalIgnoreCase)))
                    {
                        var root = XDocument.Load(part.GetStream()).Root;
                        if (root.Name == Properties + "properties")
                            properties.AddRange(root.Elements("documentManagement").Elements().Where(e => !e.HasElements && e.Attributes().All(a => a.Name.LocalName != "nil"))
                                .Where(e => properties.All(p => (string)p.Attribute("name") != e.Name.LocalName))
                                .Select(e => new XElement("property", new XAttribute("name", e.Name.LocalName), e.Value)));
                    }
                }
            }
            catch (Exception ex) when (ex is FileFormatException || ex is IOException || ex is System.Xml.XmlException)
            {
            }
            return properties;
        }
    }
}
