// Stand-in for Microsoft.Office.Interop.Word.Application (Word interop, not served here).
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Word
{
    public delegate void ApplicationEvents4_DocumentOpenEventHandler(Document Doc);
    public delegate void ApplicationEvents4_DocumentChangeEventHandler();
    public delegate void ApplicationEvents4_DocumentBeforeCloseEventHandler(Document Doc, ref bool Cancel);

    public interface Application
    {
        bool Visible { get; set; }
        Documents Documents { get; }
        Window ActiveWindow { get; }
        Document ActiveDocument { get; }
        Selection Selection { get; }
        string Version { get; }
        string Caption { get; }
        string StatusBar { set; }
        bool ScreenUpdating { get; set; }
        bool CheckLanguage { get; set; }
        Dialogs Dialogs { get; }
        CommandBars CommandBars { get; }
        COMAddIns COMAddIns { get; }
        object Run(string MacroName, object varg1 = null, object varg2 = null, object varg3 = null);
        void Quit(object SaveChanges = null, object OriginalFormat = null, object RouteDocument = null);
        void Activate();
        RecentFiles RecentFiles { get; }
        event ApplicationEvents4_DocumentOpenEventHandler DocumentOpen;
        event ApplicationEvents4_DocumentChangeEventHandler DocumentChange;
        event ApplicationEvents4_DocumentBeforeCloseEventHandler DocumentBeforeClose;
    }
}
