// Stand-in for Microsoft.Office.Interop.Word.Dialog, Dialogs, WdWordDialog and WdWordDialogTab (Word interop, not served here).
// ComImport (with a stand-in GUID) lets callers leave out "ref" on the optional TimeOut, as with the real interop types.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("5E0C4C1B-7A55-4C1D-9B61-0D2E1A7C3F01")]
    public interface Dialog
    {
        Application Application { get; }
        int CommandBarId { get; }
        string CommandName { get; }
        int Creator { get; }
        WdWordDialogTab DefaultTab { get; set; }
        object Parent { get; }
        WdWordDialog Type { get; }
        int Display([Optional] ref object TimeOut);
        int Show([Optional] ref object TimeOut);
        void Execute();
        void Update();
    }

    public interface Dialogs
    {
        Dialog this[WdWordDialog Index] { get; }
    }

    public enum WdWordDialog
    {
        wdDialogFileSaveAs = 84
    }

    public enum WdWordDialogTab
    {
    }
}
