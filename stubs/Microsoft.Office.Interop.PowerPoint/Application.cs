// Stand-in for Microsoft.Office.Interop.PowerPoint.Application (PowerPoint interop, not served here).
namespace Microsoft.Office.Interop.PowerPoint
{
    public delegate void EApplication_PresentationOpenEventHandler(Presentation Pres);

    public interface Application
    {
        Presentations Presentations { get; }
        DocumentWindow ActiveWindow { get; }
        event EApplication_PresentationOpenEventHandler PresentationOpen;
    }
}
