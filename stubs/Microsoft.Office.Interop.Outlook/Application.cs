// Stand-in for Microsoft.Office.Interop.Outlook.Application (Outlook interop, not served here).
namespace Microsoft.Office.Interop.Outlook
{
    public interface Application
    {
        object CreateItem(OlItemType ItemType);
    }
}
