// Stand-in for Microsoft.Office.Interop.Excel.Window (Excel interop, not served here).
namespace Microsoft.Office.Interop.Excel
{
    public interface Window
    {
        string Caption { get; }
    }
}
