// Stand-in for Microsoft.Office.Interop.Word.Template (Word interop, not served here): a document's attached template,
// of which 025's OfficeFileHelper reads the folder.
namespace Microsoft.Office.Interop.Word
{
    public class Template
    {
        public Template(string fullName) => FullName = fullName;

        public string FullName { get; }

        public string Path => FullName.Substring(0, System.Math.Max(FullName.LastIndexOfAny(new[] { '/', '\\' }), 0));
    }
}
