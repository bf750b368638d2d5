/*
 * Returns an Outlook Application COM object. When an OUTLOOK process exists, it first tries to
 * attach to the running instance and falls back to creating one by ProgID; with no such process it
 * creates one directly. IsOutlookRunning exposes the same process check to callers.
 */
using System.Linq;

namespace RallaVik.DMF.WPFExtensions.CreateNewDocument.Helpers
{
    public static class OutlookApplicationHelper
    {
        private const string ProcessName = "OUTLOOK";

        public static Microsoft.Office.Interop.Outlook.Application GetApplication()
        {
            if (System.Diagnostics.Process.GetProcessesByName(ProcessName).Length > 0)
            {
                try
                {
                    return (Microsoft.Office.Interop.Outlook.Application)System.Runtime.InteropServices.Marshal.GetActiveObject("Outlook.Application");
                }
                catch
                {
                    // Any failure to attach falls back here at once, with no retry, delay or
                    // tracing.
                    return (Microsoft.Office.Interop.Outlook.Application)Microsoft.VisualBasic.Interaction.CreateObject("Outlook.Application");
                }
            }
            else
            {
                return (Microsoft.Office.Interop.Outlook.Application)Microsoft.VisualBasic.Interaction.CreateObject("Outlook.Application");
            }
        }

        public static bool IsOutlookRunning()
        {
            var processes = System.Diagnostics.Process.GetProcessesByName(ProcessName);
            return processes.Any();
        }
    }
}
