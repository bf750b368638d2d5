// Stand-in for Microsoft.Office.Core.IRibbonUI (Office interop, not served here).
namespace Microsoft.Office.Core
{
    public interface IRibbonUI
    {
        void Invalidate();
    }
}
