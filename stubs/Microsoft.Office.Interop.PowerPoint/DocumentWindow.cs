// Stand-in for Microsoft.Office.Interop.PowerPoint.DocumentWindow (PowerPoint interop, not served here).
namespace Microsoft.Office.Interop.PowerPoint
{
    public interface DocumentWindow
    {
        string Caption { get; }
        int HWND { get; }
        float Left { get; set; }
        float Top { get; set; }
        float Width { get; set; }
        float Height { get; set; }
        Selection Selection { get; }
        void Activate();
    }

    public interface DocumentWindows
    {
        DocumentWindow Item(int Index);
    }
}
