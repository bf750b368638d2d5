// Stand-in for Microsoft.Office.Interop.PowerPoint.Presentations (PowerPoint interop, not served here).
using System.Collections;

namespace Microsoft.Office.Interop.PowerPoint
{
    public interface Presentations : IEnumerable
    {
        int Count { get; }
        Presentation Open(string FileName, object ReadOnly = null, object Untitled = null, object WithWindow = null);
    }
}
