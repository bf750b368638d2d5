/*
 * Static pass-throughs that send exceptions, errors, information and warnings to
 * DMFUtilities.Trace, one Trace method per level.
 */
namespace RallaVik.DMF.Interop
{
    using System;

    public class Logging
    {
        public static void LogError(Exception ex)
        {
            DMFUtilities.Trace.WriteError(ex);
        }

        public static void LogError(string message)
        {
            DMFUtilities.Trace.WriteError(message);
        }

        public static void LogInformation(string message)
        {
            DMFUtilities.Trace.WriteInformation(message);
        }

        public static void LogWarning(string message)
        {
            DMFUtilities.Trace.WriteWarning(message);
        }
    }
}
