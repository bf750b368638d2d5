// Stand-in for Microsoft.Office.Interop.Excel.XlFileFormat (Excel interop, not served here).
namespace Microsoft.Office.Interop.Excel
{
    public enum XlFileFormat
    {
        xlSYLK = 2,
        xlCSV = 6,
        xlDIF = 9,
        xlTemplate8 = 17,
        xlAddIn = 18,
        xlTextWindows = 20,
        xlHtml = 44,
        xlWebArchive = 45,
        xlXMLSpreadsheet = 46,
        xlExcel12 = 50,
        xlOpenXMLWorkbook = 51,
        xlOpenXMLWorkbookMacroEnabled = 52,
        xlOpenXMLTemplateMacroEnabled = 53,
        xlOpenXMLTemplate = 54,
        xlOpenXMLAddIn = 55,
        xlOpenDocumentSpreadsheet = 60,
        xlWorkbookNormal = -4143
    }
}
