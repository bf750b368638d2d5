/*
 * Returns a PowerPoint Application COM object. It starts a new visible, activated instance when no
 * POWERPNT process exists, and otherwise attaches to the registered PowerPoint.Application object,
 * retrying eleven times one second apart before throwing InvalidOperationException. The finally
 * block then tries to bring the window forward, and does nothing if no application was obtained.
 * The extension class adds an Activate overload that waits out one specific COM error while the
 * new instance is busy.
 */
using System.Linq;

namespace RallaVik.DMF.WPFExtensions.CreateNewDocument.Helpers
{
    public static class PowerPointApplicationHelper
    {
        private const string ProcessName = "POWERPNT";
        private const string ActiveObjectName = "PowerPoint.Application";

        public static Microsoft.Office.Interop.PowerPoint.Application GetApplication()
        {
            Microsoft.Office.Interop.PowerPoint.Application application = null;
            try
            {
                if (IsPowerPointRunning() == false)
                {
                    application = CreatePowerPointApp();
                    return application;
                }
                // i runs from 0 through 10 inclusive, which gives eleven attach attempts.
                for (int i = 0; i <= 10; i++)
                {
                    try
                    {
                        application = (Microsoft.Office.Interop.PowerPoint.Application)System.Runtime.InteropServices.Marshal.GetActiveObject(ActiveObjectName);                        
                        return application;
                    }
                    catch (System.Exception e)
                    {
                        DMFUtilities.Trace.WriteWarning(e.ToString());
                        System.Threading.Thread.Sleep(1000);
                    }
                }
                throw new System.InvalidOperationException("Unable to start PowerPoint Application.");
            }
            finally
            {
                SetWindowToForeground(application);
            }
        }

        /// <summary>
        /// Exceptions are traced and swallowed so that the foreground step cannot fail the caller.
        /// The PowerPoint property is HWND, not Hwnd as in Excel.
        /// </summary>
        public static void SetWindowToForeground(Microsoft.Office.Interop.PowerPoint.Application app)
        {            
            try
            {
                if (app != null)
                {
                    RallaVik.DMF.WPFExtensions.Utilities.WindowHelper.SetToForeground(new System.IntPtr(app.HWND));
                }
            }
            catch (System.Exception ex)
            {
                DMFUtilities.Trace.WriteWarning(ex.ToString());
            }            
        }       

        private static Microsoft.Office.Interop.PowerPoint.Application CreatePowerPointApp()
        {
            var app = (Microsoft.Office.Interop.PowerPoint.Application)System.Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(new System.Guid("91493441-5A91-11CF-8700-00AA0060263B")));
            // PowerPoint's Visible takes an MsoTriState, not a bool.
            app.Visible = Microsoft.Office.Core.MsoTriState.msoTrue;
            // Passing an argument selects the extension overload with waitIfBusy set, so a busy
            // new instance is retried instead of failing at once.
            app.Activate(true);
            return app;
        }

        private static bool IsPowerPointRunning()
        {
            var processes = System.Diagnostics.Process.GetProcessesByName(ProcessName);
            return processes.Any();
        }
    }

    /// <summary>
    /// Holds an Activate overload with optional parameters. Extension methods bind only when no
    /// instance method fits, so the parameterless call inside it reaches the COM Activate rather
    /// than recursing.
    /// </summary>
    public static class PowerPointApplicationExtensionMethods
    {
        /// <summary>
        /// The debugger steps over this method instead of into each retry.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        public static void Activate(this Microsoft.Office.Interop.PowerPoint.Application app, bool waitIfBusy = false, int retryAttempt = 0)
        {
            try
            {
                app.Activate();
            }
            catch (System.Runtime.InteropServices.COMException ex)
            {
                // Only this COM error code is retried or rethrown; a COMException with any other
                // code is caught and the method returns normally.
                if (ex.ErrorCode == -2146823687)
                {
                    if ((waitIfBusy) && (retryAttempt < 10))
                    {                        
                        System.Threading.Thread.Sleep(2000);
                        // With waitIfBusy set, retryAttempt values 0 through 9 retry. That means
                        // up to eleven calls, ten two-second sleeps and about twenty seconds in
                        // all, before the call at attempt 10 traces the error and rethrows through
                        // every outer frame.
                        app.Activate(waitIfBusy, retryAttempt += 1);
                    }
                    else
                    {
                        DMFUtilities.Trace.WriteError(ex.ToString());
                        throw;
                    }
                }
            }
        }
    }
}
