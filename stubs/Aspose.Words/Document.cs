// Stand-in for Aspose.Words.Document (Aspose.Words is not to be used): reads the custom properties
// (docProps/custom.xml) of an Office Open XML document; other formats throw.
using System.IO.Compression;
using System.Linq;
using System.Xml.Linq;
using Aspose.Words.Properties;

namespace Aspose.Words
{
    public partial class Document
    {
        public Document(string fileName)
        {
            CustomDocumentProperties = new CustomDocumentProperties();
            using (var zip = ZipFile.OpenRead(fileName))
            {
                var entry = zip.GetEntry("docProps/custom.xml");
                if (entry == null) return;
                using (var s = entry.Open())
                {
                    foreach (var p in XDocument.Load(s).Root.Elements().Where(e => e.Name.LocalName == "property"))
                        CustomDocumentProperties.Add((string)p.Attribute("name"), p.Elements().FirstOrDefault()?.Value);
                }
            }
        }

        public CustomDocumentProperties CustomDocumentProperties { get; }
    }
}
