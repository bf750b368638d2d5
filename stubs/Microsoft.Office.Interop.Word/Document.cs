// Stand-in for Microsoft.Office.Interop.Word.Document (Word interop, not served here).
namespace Microsoft.Office.Interop.Word
{
    public interface Document
    {
        string FullName { get; }
    }
}
