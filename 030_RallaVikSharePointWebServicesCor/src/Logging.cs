/*
 * Routes library log messages to the logger held in CallerSettings and does nothing when none is
 * set. The tracing pair writes matching entries. The call writer stamps a fresh correlation
 * activity id and lists the caller's arguments. The return writer reads that same id, so the two
 * lines can be paired. Both tracing methods swallow every exception, so logging cannot break a web
 * call.
 */
using System;
using System.Xml;
using System.Reflection;
using System.Diagnostics;

namespace RallaVik.SharePoint.WebServices.Core
{
    public class Logging
    {
        private static bool logWsCalls()
        {
            if (CallerSettings.logger == null)
                return false;
            return true;
        }

        public static void writeWebServiceCall(params object[] parms)
        {
            try
            {
                if (!logWsCalls())
                    return;

                Trace.CorrelationManager.ActivityId = Guid.NewGuid();
                // Frame 1 is the method that called writeWebServiceCall, so its name and
                // parameters are logged. The parms array is matched to those parameters by
                // position, so it must be passed in the same order and number.
                MethodBase mi = (new StackFrame(1)).GetMethod();
                string methodName = mi.Name;
                string argList = "";
                int i = 0;
                ParameterInfo[] pis = mi.GetParameters();
                foreach (ParameterInfo pi in pis)
                {
                    object parm = parms[i];
                    if (parm == null)
                    { argList += (pi.Name + ": null"); }
                    else if (parm is string)
                    { argList += (pi.Name + ": " + Convert.ToString(parm)); }
                    else if (parm is int)
                    { argList += (pi.Name + ":" + Convert.ToString(parm)); }
                    else if (parm is bool)
                    { argList += (pi.Name + ":" + Convert.ToString(parm)); }
                    else if (parm is XmlNode)
                    { argList += (pi.Name + ": " + ((XmlNode)parm).OuterXml); }
                    else
                    { argList += (pi.Name + ": " + parm.ToString()); }

                    argList += Environment.NewLine;
                    i++;
                }

                string logMsg;
                logMsg = "ActivityID: " + Trace.CorrelationManager.ActivityId.ToString();
                logMsg += (" Calling web service method " + methodName);
                // A caller with no parameters ends the message with a period instead of an
                // argument block.
                if (pis.Length != 0)
                {
                    logMsg += (" with arguments:" + Environment.NewLine + argList);
                }
                else
                {
                    logMsg += (".");
                }
                logMsg += Environment.NewLine;

                writeInformation(logMsg);
            }
            catch { }

        }

        public static void writeWebServiceReturn(object value)
        {
            try
            {
                if (!Logging.logWsCalls())
                    return;

                // Reuses the activity id set by the last writeWebServiceCall in this flow rather
                // than making a new one, which is what links this return to its call.
                string logMsg = "ActivityID: " + Trace.CorrelationManager.ActivityId.ToString() + " Returned value: " + Environment.NewLine;
                if (value == null)
                { logMsg += "null"; }
                else if (value is string)
                { logMsg += (string)value; }
                else if (value is int)
                { logMsg += Convert.ToString(value); }
                else if (value is bool)
                { logMsg += Convert.ToString(value); }
                else if (value is XmlNode)
                { logMsg += ((XmlNode)value).OuterXml; }
                else
                { logMsg += value.ToString(); }
                writeInformation(logMsg);
            }
            catch { }
        }

        public static void writeError(string s)
        {
            if (CallerSettings.logger == null)
                return;
            CallerSettings.logger.LogError(s);
        }

        public static void writeInformation(string s)
        {
            if (CallerSettings.logger == null)
                return;
            CallerSettings.logger.LogInformation(s);
        }

        public static void writeWarning(string s)
        {
            if (CallerSettings.logger == null)
                return;
            CallerSettings.logger.LogWarning(s);
        }

    }
}
