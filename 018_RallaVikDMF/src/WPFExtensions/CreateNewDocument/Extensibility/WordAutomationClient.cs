/*
 * Asks the RallaVik.DMF.Word COM add-in inside a given Word instance to save to a path. The add-in
 * is found by ProgId and its SaveAsAsync is invoked by late binding on its Object, with an empty
 * property table, the path and two false flags. If the add-in is absent, InvalidOperationException
 * is thrown.
 */
using System.Linq;

namespace RallaVik.DMF.WPFExtensions.CreateNewDocument.Extensibility
{
    public static class WordAutomationClient
    {
        public static void ShowSaveAsDialog(Microsoft.Office.Interop.Word.Application app, string savePath)
        {
            var addIn = app.COMAddIns.OfType<Microsoft.Office.Core.COMAddIn>().FirstOrDefault(x => x.ProgId.Equals("RallaVik.DMF.Word"));
            if (addIn == null)
            {
                throw new System.InvalidOperationException("The 'RallaVik.DMF.Word' add-in is not installed. Please install it and try again.");
            }
            var properties = new System.Collections.Hashtable();
            object[] args = { properties, savePath, false, false };
            addIn.GetType().InvokeMember("SaveAsAsync", System.Reflection.BindingFlags.InvokeMethod, null, addIn.Object, args);
        }
    }
}
