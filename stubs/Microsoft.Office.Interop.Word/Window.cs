// Stand-in for Microsoft.Office.Interop.Word.Window (Word interop, not served here).
namespace Microsoft.Office.Interop.Word
{
    public interface Window
    {
        string Caption { get; }
        int Hwnd { get; }
        WdWindowState WindowState { get; set; }
        Selection Selection { get; }
        void SetFocus();
    }

    public enum WdWindowState
    {
        wdWindowStateNormal = 0,
        wdWindowStateMaximize = 1,
        wdWindowStateMinimize = 2
    }
}
