// Stand-in for Microsoft.Office.Interop.Excel.Application (Excel interop, not served here).
namespace Microsoft.Office.Interop.Excel
{
    public interface Application
    {
        bool Visible { get; set; }
        Workbooks Workbooks { get; }
        AddIns AddIns { get; }
        Window ActiveWindow { get; }
    }
}
