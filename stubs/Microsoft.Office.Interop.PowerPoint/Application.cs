// Stand-in for Microsoft.Office.Interop.PowerPoint.Application (PowerPoint interop, not served here).
namespace Microsoft.Office.Interop.PowerPoint
{
    public interface Application
    {
        Presentations Presentations { get; }
        DocumentWindow ActiveWindow { get; }
    }
}
