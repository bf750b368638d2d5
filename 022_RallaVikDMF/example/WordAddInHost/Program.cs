using System;
using System.Collections;
using System.Threading.Tasks;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;
using RallaVik.DMF.Office.AddIns;
using RallaVik.DMF.Office.Extensibility;
using RallaVik.DMF.Office.Extensibility.Word;

namespace WordAddInHost
{
    /// <summary>
    /// Opens a library document in a stand-in Word, connects the DMF Word add-in (ProgId RallaVik.DMF.Word) and, as a
    /// client add-in would, takes its automation service from the COM add-in and asks it to save the document; the
    /// client's DocumentBeforeDmfSave handler cancels, so the save answers false without showing the Save dialog.
    /// </summary>
    internal static class Program
    {
        private static int Main()
        {
            // The user options come from a folder of their own, as in the local service, which this example does not start.
            DMFUtilities.DMFSettings.Current = new RallaVik.DMF.ServiceTypes.UserOptions(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "WordAddInHost"));

            var word = new ApplicationClass();
            word.Documents.Open("http://sharepoint.example/Shared Documents/Report.docx");

            var comAddIn = new COMAddInClass("RallaVik.DMF.Word", new WordAddIn(), word);
            ((COMAddInsClass)word.COMAddIns).Add(comAddIn);
            comAddIn.Connect = true;
            Console.WriteLine($"Connected {comAddIn.ProgId}: {comAddIn.Object.GetType().FullName}");

            var service = (DmfDocumentAutomationService)comAddIn.Object;
            service.DocumentBeforeDmfSave += (Document doc, ref bool cancel) =>
            {
                Console.WriteLine($"DocumentBeforeDmfSave: {doc.FullName} (the client cancels)");
                cancel = true;
            };
            service.DocumentAfterDmfSave += (doc, success) => Console.WriteLine($"DocumentAfterDmfSave: {success}");

            var tcs = new RemoteTaskCompletionSource();
            var properties = new Hashtable { { "Title", "Report" } };
            service.SaveAsAsync(ref properties, "http://sharepoint.example/Shared Documents/Report.docx", tcs: tcs);
            Console.WriteLine($"SaveAsAsync answered: {((Task<object>)tcs.Task).Result}");

            comAddIn.Connect = false;
            return 0;
        }

        /// <summary>The client's side of a remote task: the service completes it.</summary>
        private sealed class RemoteTaskCompletionSource : IRemoteTaskCompletionSource
        {
            private readonly TaskCompletionSource<object> _tcs = new TaskCompletionSource<object>();

            public Task Task => _tcs.Task;
            public void SetCanceled() => _tcs.SetCanceled();
            public void SetException(Exception[] exception) => _tcs.SetException(exception);
            public void SetResult(object result) => _tcs.SetResult(result);
        }
    }
}
