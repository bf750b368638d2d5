using Microsoft.Office.Interop.Excel;

namespace rallavik.office.utilities
{
    /// <summary>
    /// The Excel wrapper with its files typed as workbooks.
    /// </summary>
    public interface IExcelApplication
    {
        Workbook ActiveFile { get; }

        Workbook GetFile(string name);

        Workbook OpenFile(string name);
    }
}
