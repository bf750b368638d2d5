// Stand-in for Microsoft.Office.Interop.Excel.Application (Excel interop, not served here).
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Excel
{
    public delegate void AppEvents_WorkbookOpenEventHandler(Workbook Wb);
    public delegate void AppEvents_WorkbookActivateEventHandler(Workbook Wb);
    public delegate void AppEvents_WorkbookBeforeCloseEventHandler(Workbook Wb, ref bool Cancel);
    public delegate void AppEvents_WindowActivateEventHandler(Workbook Wb, Window Wn);

    public interface Application
    {
        bool Visible { get; set; }
        Workbooks Workbooks { get; }
        AddIns AddIns { get; }
        Window ActiveWindow { get; }
        Workbook ActiveWorkbook { get; }
        string Version { get; }
        string Caption { get; }
        object StatusBar { get; set; }
        bool ScreenUpdating { get; set; }
        bool DisplayAlerts { get; set; }
        bool Interactive { get; set; }
        int Hwnd { get; }
        CommandBars CommandBars { get; }
        COMAddIns COMAddIns { get; }
        object Run(object Macro, object Arg1 = null, object Arg2 = null, object Arg3 = null);
        void Quit();
        object Selection { get; }
        object Columns { get; }
        RecentFiles RecentFiles { get; }
        event AppEvents_WorkbookOpenEventHandler WorkbookOpen;
        event AppEvents_WorkbookActivateEventHandler WorkbookActivate;
        event AppEvents_WorkbookBeforeCloseEventHandler WorkbookBeforeClose;
        event AppEvents_WindowActivateEventHandler WindowActivate;
    }
}
