// Stand-in for Microsoft.Office.Interop.Excel.RecentFiles and RecentFile (Excel interop, not served here).
using System.Collections;

namespace Microsoft.Office.Interop.Excel
{
    public interface RecentFiles : IEnumerable
    {
        int Count { get; }
        RecentFile Item(int Index);
        RecentFile Add(string Name);
    }

    public interface RecentFile
    {
        string Name { get; }
        string Path { get; }
    }
}
