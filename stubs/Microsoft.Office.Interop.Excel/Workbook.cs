// Stand-in for Microsoft.Office.Interop.Excel.Workbook, Sheets, XlSaveAsAccessMode and XlRemoveDocInfoType (Excel interop, not served here).
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Excel
{
    public interface Workbook
    {
        Application Application { get; }
        string Name { get; }
        string FullName { get; }
        XlFileFormat FileFormat { get; }
        bool Saved { get; set; }
        bool ReadOnly { get; }
        bool ReadOnlyRecommended { get; }
        object ActiveSheet { get; }
        object BuiltinDocumentProperties { get; }
        object CustomDocumentProperties { get; }
        CustomXMLParts CustomXMLParts { get; }
        Sheets Sheets { get; }
        Sheets Worksheets { get; }
        bool CanCheckIn();
        void Save();
        void SaveAs(object Filename, object FileFormat, object Password, object WriteResPassword, object ReadOnlyRecommended,
            object CreateBackup, XlSaveAsAccessMode AccessMode, object ConflictResolution, object AddToMru, object TextCodepage,
            object TextVisualLayout, object Local);
        void CheckInWithVersion(object SaveChanges, object Comments, object MakePublic, object VersionType);
        void Close(object SaveChanges = null, object Filename = null, object RouteWorkbook = null);
        void LockServerFile();
        void RemoveDocumentInformation(XlRemoveDocInfoType RemoveDocInfoType);
    }

    public enum XlRemoveDocInfoType
    {
        xlRDIAll = 99
    }

    public interface Sheets
    {
    }

    public interface _Worksheet
    {
        void Activate();
    }

    public enum XlSaveAsAccessMode
    {
        xlNoChange = 1
    }
}
