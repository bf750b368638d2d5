// Stand-in for Microsoft.Office.Interop.PowerPoint.Presentation / _Presentation, Slides, Designs and Master
// (PowerPoint interop, not served here).
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    public interface _Presentation
    {
        Application Application { get; }
        DocumentWindows Windows { get; }
        string Name { get; }
        string FullName { get; }
        MsoTriState Saved { get; set; }
        MsoTriState ReadOnly { get; }
        object BuiltInDocumentProperties { get; }
        object CustomDocumentProperties { get; }
        CustomXMLParts CustomXMLParts { get; }
        Slides Slides { get; }
        Designs Designs { get; }
        Master NotesMaster { get; }
        Master HandoutMaster { get; }
        bool CanCheckIn();
        void Save();
        void SaveAs(string FileName, PpSaveAsFileType FileFormat);
        void CheckInWithVersion(bool Saved, object Comments, object MakePublic, object VersionType);
        void Close();
        void LockServerFile();
        void RemoveDocumentInformation(PpRemoveDocInfoType Type);
    }

    public enum PpRemoveDocInfoType
    {
        ppRDIAll = 99
    }

    public interface Presentation : _Presentation
    {
    }

    public interface Slides
    {
    }

    public interface Designs
    {
    }

    public interface Master
    {
    }
}
