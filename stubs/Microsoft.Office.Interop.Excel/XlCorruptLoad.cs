// Stand-in for Microsoft.Office.Interop.Excel.XlCorruptLoad (Excel interop, not served here).
namespace Microsoft.Office.Interop.Excel
{
    public enum XlCorruptLoad
    {
        xlNormalLoad = 0,
        xlRepairFile = 1,
        xlExtractData = 2
    }
}
