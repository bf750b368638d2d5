/*
 * Returns an Outlook automation object. It attaches to the running instance when an OUTLOOK
 * process exists and starts a new instance otherwise. If attaching through the running object
 * table fails, the error is logged as a warning and a new instance is created instead.
 */
using RallaVik.DMF.Interop;
using Microsoft.Office.Interop.Outlook;
using Microsoft.VisualBasic;
using System;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.CommandExtensions.Helpers
{
    internal static class OutlookApplicationHelper
    {
        private const string ProcessName = "OUTLOOK";
        private const string ProgId = "Outlook.Application";

        internal static Application GetApplication()
        {
            if (!IsOutlookRunning())
            {
                return (Application)Interaction.CreateObject(ProgId, "");
            }

            try
            {
                return (Application)Marshal.GetActiveObject(ProgId);
            }
            catch (System.Exception ex)
            {
                Logging.LogWarning(ex.ToString());
                return (Application)Interaction.CreateObject(ProgId, "");
            }
        }

        /// <summary>
        /// Matches by process name only, so any process named OUTLOOK counts as running.
        /// </summary>
        internal static bool IsOutlookRunning()
        {
            return Process.GetProcessesByName(ProcessName).Any();
        }
    }
}
