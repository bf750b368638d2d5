// Stand-in for Microsoft.Office.Interop.Excel.Workbook (Excel interop, not served here).
namespace Microsoft.Office.Interop.Excel
{
    public interface Workbook
    {
        string FullName { get; }
    }
}
