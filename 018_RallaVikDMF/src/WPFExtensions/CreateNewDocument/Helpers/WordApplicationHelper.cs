/*
 * Returns a Word Application COM object. It starts a new visible, activated instance when no
 * WINWORD process exists, and otherwise attaches to the registered Word.Application object,
 * retrying eleven times one second apart before throwing InvalidOperationException. The finally
 * block then tries to bring the window forward, and does nothing when no application was obtained.
 * SetWindowToForeground is not among these members. The extension class supplies the waiting
 * Activate overload used when a new instance is created.
 */
using System.Linq;

namespace RallaVik.DMF.WPFExtensions.CreateNewDocument.Helpers
{
    public static partial class WordApplicationHelper
    {
        private const string ProcessName = "WINWORD";
        private const string ActiveObjectName = "Word.Application";

        public static Microsoft.Office.Interop.Word.Application GetApplication()
        {
            Microsoft.Office.Interop.Word.Application application = null;
            try
            {
                if (IsWordRunning() == false)
                {
                    application = CreateWordApp();
                    return application;
                }
                // i runs from 0 through 10 inclusive, which gives eleven attach attempts and about
                // eleven seconds of sleeping in total.
                for (int i = 0; i <= 10; i++)
                {
                    try
                    {
                        application = (Microsoft.Office.Interop.Word.Application)System.Runtime.InteropServices.Marshal.GetActiveObject(ActiveObjectName);
                        return application;
                    }
                    catch (System.Exception e)
                    {
                        DMFUtilities.Trace.WriteWarning(e.ToString());
                        System.Threading.Thread.Sleep(1000);
                    }
                }
                throw new System.InvalidOperationException("Unable to start Word Application.");
            }
            finally
            {
                SetWindowToForeground(application);
            }
        }

        /// <summary>
        /// Any exception while reading ActiveWindow is turned into a null result.
        /// </summary>
        private static Microsoft.Office.Interop.Word.Window GetActiveWindow(Microsoft.Office.Interop.Word.Application app)
        {
            try
            {
                return app.ActiveWindow;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Any failure in creating or activating the instance is traced as an error and then
        /// rethrown unchanged to GetApplication.
        /// </summary>
        private static Microsoft.Office.Interop.Word.Application CreateWordApp()
        {
            try
            {
                var app = (Microsoft.Office.Interop.Word.Application)System.Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(new System.Guid("000209FF-0000-0000-C000-000000000046")));
                app.Visible = true;
                // Passing true selects the extension overload, which retries the busy error for up
                // to about twenty seconds.
                app.Activate(true);
                return app;
            }
            catch (System.Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex.ToString());
                throw;
            }
        }

        private static bool IsWordRunning()
        {
            var processes = System.Diagnostics.Process.GetProcessesByName(ProcessName);
            return processes.Any();
        }
    }

    /// <summary>
    /// Holds an Activate overload with optional parameters; the parameterless call inside it binds
    /// to the COM instance method.
    /// </summary>
    public static class WordApplicationExtensionMethods
    {
        [System.Diagnostics.DebuggerStepThrough]
        public static void Activate(this Microsoft.Office.Interop.Word.Application app, bool waitIfBusy = false, int retryAttempt = 0)
        {
            try
            {
                app.Activate();
            }
            catch (System.Runtime.InteropServices.COMException ex)
            {
                // Only this COM error code is retried or rethrown; a COMException with any other
                // code ends the method normally.
                if (ex.ErrorCode == -2146823687)
                {
                    if ((waitIfBusy) && (retryAttempt < 10))
                    {                        
                        System.Threading.Thread.Sleep(2000);
                        // retryAttempt values 0 through 9 retry, which gives at most eleven calls
                        // with two-second sleeps between them.
                        app.Activate(waitIfBusy, retryAttempt += 1);
                    }
                    else
                    {
                        // Unlike the PowerPoint version, the final failure is rethrown without
                        // being traced here.
                        throw;
                    }
                }
            }
        }
    }
}
