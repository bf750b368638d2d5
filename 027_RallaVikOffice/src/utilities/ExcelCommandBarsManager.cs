/*
 * Keeps the inherited ActiveCommandBars in step with Excel: each time an Excel window is
 * activated, the handler copies the application's CommandBars into it. It stays null until the
 * first activation.
 */
using Excel = Microsoft.Office.Interop.Excel;
using Microsoft.Office.Core;

namespace rallavik.office.utilities
{
    public class ExcelCommandBarsManager : CommandBarsManager
    {
        readonly Excel.Application _application;
        
        public ExcelCommandBarsManager(Excel.Application application)
        {
            _application = application;
            _application.WindowActivate += WindowActivate;
        }

        private void WindowActivate(Excel.Workbook Wb, Excel.Window Wn)
        {
            ActiveCommandBars = _application.CommandBars;
        }
    }
}
