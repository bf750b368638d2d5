// Stand-in for Microsoft.Office.Interop.Word.Document, WdSaveFormat, WdSaveOptions, WdProtectionType and WdRemoveDocInfoType (Word interop, not served here).
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Word
{
    public interface Document
    {
        Application Application { get; }
        Window ActiveWindow { get; }
        string Name { get; }
        string FullName { get; }
        string Path { get; }
        int SaveFormat { get; }
        bool Saved { get; set; }
        bool ReadOnly { get; }
        bool SpellingChecked { get; set; }
        bool GrammarChecked { get; set; }
        object BuiltInDocumentProperties { get; }
        object CustomDocumentProperties { get; }
        CustomXMLParts CustomXMLParts { get; }
        bool CanCheckin();
        void Save();
        void SaveAs2(object FileName, object FileFormat = null, object LockComments = null, object Password = null, object AddToRecentFiles = null);
        void CheckInWithVersion(bool SaveChanges, object Comments = null, object MakePublic = null, object VersionType = null);
        void Close(object SaveChanges = null, object OriginalFormat = null, object RouteDocument = null);
        void LockServerFile();
        Hyperlinks Hyperlinks { get; }
        WdProtectionType ProtectionType { get; }
        void RemoveDocumentInformation(WdRemoveDocInfoType RemoveDocInfoType);
    }

    public enum WdProtectionType
    {
        wdNoProtection = -1,
        wdAllowOnlyRevisions = 0,
        wdAllowOnlyComments = 1,
        wdAllowOnlyFormFields = 2,
        wdAllowOnlyReading = 3
    }

    public enum WdRemoveDocInfoType
    {
        wdRDIAll = 99
    }

    public enum WdSaveFormat
    {
        wdFormatDocument = 0,
        wdFormatTemplate = 1,
        wdFormatText = 2,
        wdFormatRTF = 6,
        wdFormatHTML = 8,
        wdFormatWebArchive = 9,
        wdFormatXML = 11,
        wdFormatXMLDocument = 12,
        wdFormatXMLDocumentMacroEnabled = 13,
        wdFormatXMLTemplate = 14,
        wdFormatXMLTemplateMacroEnabled = 15,
        wdFormatPDF = 17,
        wdFormatXPS = 18
    }

    public enum WdSaveOptions
    {
        wdPromptToSaveChanges = -2,
        wdSaveChanges = -1,
        wdDoNotSaveChanges = 0
    }
}
