// Stand-in for Microsoft.Office.Interop.Word.Window (Word interop, not served here).
namespace Microsoft.Office.Interop.Word
{
    public interface Window
    {
        string Caption { get; }
    }
}
