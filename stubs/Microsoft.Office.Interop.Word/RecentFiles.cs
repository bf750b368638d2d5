// Stand-in for Microsoft.Office.Interop.Word.RecentFiles and RecentFile (Word interop, not served here).
using System.Collections;

namespace Microsoft.Office.Interop.Word
{
    public interface RecentFiles : IEnumerable
    {
        int Count { get; }
        RecentFile Item(int Index);
        RecentFile Add(object Document, object ReadOnly = null);
    }

    public interface RecentFile
    {
        string Name { get; }
        string Path { get; }
    }
}
