namespace RallaVik.DMF.OutlookShared.Monitor
{
    /// <summary>
    /// Marshal.ReleaseComObject for the folder monitor (as 017's and 024's Marshal): releases a COM object as the
    /// framework does; objects that are not COM objects (Outlook's stand-in items under Mono) hold no COM reference,
    /// and the framework's call would throw for them, so they are left to the garbage collector.
    /// </summary>
    internal static class Marshal
    {
        public static int ReleaseComObject(object o) =>
            System.Runtime.InteropServices.Marshal.IsComObject(o) ? System.Runtime.InteropServices.Marshal.ReleaseComObject(o) : 0;
    }
}
