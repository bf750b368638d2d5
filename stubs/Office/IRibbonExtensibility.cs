// Stand-in for Microsoft.Office.Core.IRibbonExtensibility and IRibbonControl (Office interop, not served here): an
// add-in hands Office its ribbon XML, and Office passes the clicked control to the ribbon callbacks.
namespace Microsoft.Office.Core
{
    public interface IRibbonExtensibility
    {
        string GetCustomUI(string RibbonID);
    }

    public interface IRibbonControl
    {
        string Id { get; }
        object Context { get; }
        string Tag { get; }
    }
}
