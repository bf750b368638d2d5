// Stand-in for Aspose.Pdf.Facades.PdfFileInfo (Aspose.Pdf is not to be used): reads the document
// information entries and counts the page objects of an unencrypted, uncompressed PDF file.
using System;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;

namespace Aspose.Pdf.Facades
{
    public class PdfFileInfo : IDisposable
    {
        private readonly string _text;

        public PdfFileInfo(string inputFile) : this(inputFile, null) { }

        public PdfFileInfo(string inputFile, string password)
        {
            _text = Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(inputFile));
        }

        public bool HasOpenPassword => _text.Contains("/Encrypt");
        public int NumberOfPages => Regex.Matches(_text, @"/Type\s*/Page(?![A-Za-z])").Count;
        public string Author => GetMetaInfo("Author");
        public string Creator => GetMetaInfo("Creator");
        public string CreationDate => GetMetaInfo("CreationDate");
        public string Keywords => GetMetaInfo("Keywords");
        public string Producer => GetMetaInfo("Producer");
        public string Subject => GetMetaInfo("Subject");
        public string Title => GetMetaInfo("Title");

        /// <summary>The literal string value of /name, or an empty string.</summary>
        public string GetMetaInfo(string name)
        {
            var m = Regex.Match(_text, "/" + Regex.Escape(name) + @"\s*\(((?:\\.|[^\\)])*)\)");
            return m.Success ? Regex.Replace(m.Groups[1].Value, @"\\(.)", "$1") : string.Empty;
        }

        public void Dispose() { }
    }
}
