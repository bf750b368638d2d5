// Stand-in for Microsoft.Office.Interop.PowerPoint.Application (PowerPoint interop, not served here).
namespace Microsoft.Office.Interop.PowerPoint
{
    public delegate void EApplication_PresentationOpenEventHandler(Presentation Pres);

    public interface Application
    {
        Presentations Presentations { get; }
        DocumentWindow ActiveWindow { get; }
        Microsoft.Office.Core.COMAddIns COMAddIns { get; }
        int HWND { get; }
        Microsoft.Office.Core.MsoTriState Visible { get; set; }
        PpWindowState WindowState { get; set; }
        Presentation ActivePresentation { get; }
        string Version { get; }
        void Activate();
        void Quit();
        event EApplication_PresentationOpenEventHandler PresentationOpen;
    }

    public enum PpWindowState
    {
        ppWindowNormal = 1,
        ppWindowMinimized = 2,
        ppWindowMaximized = 3
    }
}
