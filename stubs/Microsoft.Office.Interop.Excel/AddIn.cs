// Stand-in for Microsoft.Office.Interop.Excel.AddIn (Excel interop, not served here).
namespace Microsoft.Office.Interop.Excel
{
    public interface AddIn
    {
        bool Installed { get; set; }
    }
}
