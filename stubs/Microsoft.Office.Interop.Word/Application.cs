// Stand-in for Microsoft.Office.Interop.Word.Application (Word interop, not served here).
namespace Microsoft.Office.Interop.Word
{
    public interface Application
    {
        bool Visible { get; set; }
        Documents Documents { get; }
        Window ActiveWindow { get; }
        object Run(string MacroName);
    }
}
