/*
 * Returns an Excel Application COM object. It starts a new visible instance when no EXCEL process
 * exists, and otherwise attaches to the running instance through the registered Excel.Application
 * object. Attaching is retried, so an instance whose process exists but whose automation object is
 * not yet available can still be reached. If every attempt fails, InvalidOperationException is
 * thrown. On every path, the finally block tries to bring the window of the resulting application
 * to the foreground.
 */
using System.Linq;

namespace RallaVik.DMF.WPFExtensions.CreateNewDocument.Helpers
{
    public static class ExcelApplicationHelper
    {
        private const string ProcessName = "EXCEL";
        private const string ActiveObjectName = "Excel.Application";

        public static Microsoft.Office.Interop.Excel.Application GetApplication()
        {
            Microsoft.Office.Interop.Excel.Application application = null;
            try
            {
                if (IsExcelRunning() == false)
                {
                    application = CreateExcelApp();
                    return application;
                }
                // Because i runs from 0 through 10 inclusive, there are eleven attempts, one
                // second apart, so roughly eleven seconds pass before the exception.
                for (int i = 0; i <= 10; i++)
                {
                    try
                    {
                        application = (Microsoft.Office.Interop.Excel.Application)System.Runtime.InteropServices.Marshal.GetActiveObject(ActiveObjectName); 
                        return application;
                    }
                    catch (System.Exception e)
                    {
                        DMFUtilities.Trace.WriteWarning(e.ToString());
                        System.Threading.Thread.Sleep(1000);
                    }
                }
                throw new System.InvalidOperationException("Unable to start Excel Application.");
            }
            finally
            {
                // This also runs on the throw path, where application is still null and the call
                // does nothing.
                SetWindowToForeground(application);
            }
        }

        /// <summary>
        /// Failures are traced as warnings and swallowed, so a foreground problem never stops
        /// GetApplication from returning the application.
        /// </summary>
        public static void SetWindowToForeground(Microsoft.Office.Interop.Excel.Application app)
        {
            try
            {
                if (app != null)
                {
                    RallaVik.DMF.WPFExtensions.Utilities.WindowHelper.SetToForeground(new System.IntPtr(app.Hwnd));
                }
            }
            catch (System.Exception ex)
            {
                DMFUtilities.Trace.WriteWarning(ex.ToString());
            }            
        }

        private static Microsoft.Office.Interop.Excel.Application CreateExcelApp()
        {
            // Creates the instance from its COM class ID. It is then made visible, because a new
            // automation instance starts hidden.
            var app = (Microsoft.Office.Interop.Excel.Application)System.Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(new System.Guid("00024500-0000-0000-C000-000000000046")));
            app.Visible = true;            
            return app;
        }

        private static bool IsExcelRunning()
        {
            // Any local process with this name counts, whether or not it exposes an automation
            // object yet.
            var processes = System.Diagnostics.Process.GetProcessesByName(ProcessName);
            return processes.Any();
        }
    }
}
