// Stand-in for Microsoft.Office.Interop.PowerPoint.DocumentWindow (PowerPoint interop, not served here).
namespace Microsoft.Office.Interop.PowerPoint
{
    public interface DocumentWindow
    {
        string Caption { get; }
    }
}
