// Stand-in for Microsoft.Office.Interop.PowerPoint.Presentation (PowerPoint interop, not served here).
namespace Microsoft.Office.Interop.PowerPoint
{
    public interface Presentation
    {
        string FullName { get; }
    }
}
