namespace RallaVik.DMF.WPFExtensions.CreateNewDocument.Helpers
{
    public static partial class WordApplicationHelper
    {
        /// <summary>
        /// Word has no application window handle; the active document window's is used. Failures are
        /// logged and swallowed, so they never replace GetApplication's result or exception.
        /// </summary>
        public static void SetWindowToForeground(Microsoft.Office.Interop.Word.Application app)
        {
            try
            {
                var window = app == null ? null : GetActiveWindow(app);
                if (window != null)
                {
                    RallaVik.DMF.WPFExtensions.Utilities.WindowHelper.SetToForeground(new System.IntPtr(window.Hwnd));
                }
            }
            catch (System.Exception ex)
            {
                DMFUtilities.Trace.WriteWarning(ex.ToString());
            }
        }
    }
}
