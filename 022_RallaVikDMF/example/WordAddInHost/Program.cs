using System;
using System.Collections;
using System.IO;
using System.Threading.Tasks;
using Extensibility;
using Microsoft.Office.Core;
using RallaVik.DMF.Office.AddIns;
using RallaVik.DMF.Office.Extensibility;
using RallaVik.DMF.Office.Extensibility.Excel;
using RallaVik.DMF.Office.Extensibility.PowerPoint;
using RallaVik.DMF.Office.Extensibility.Word;
using Excel = Microsoft.Office.Interop.Excel;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;
using Word = Microsoft.Office.Interop.Word;

namespace WordAddInHost
{
    /// <summary>
    /// Stand-in Word, Excel and PowerPoint connect the DMF add-ins (ProgIds RallaVik.DMF.Word / .Excel / .PowerPoint) and, as
    /// a client add-in would, this takes each automation service from its COM add-in and asks it to save. Without arguments
    /// the clients' before-save handlers cancel, so each save answers false without the Save dialog. With a library (or
    /// folder) URL, a new Word document and a local workbook are saved there with a Title and no properties prompt, through
    /// the local service; the PowerPoint client still cancels.
    /// </summary>
    internal static class Program
    {
        private static int Main(string[] args)
        {
            string library = args.Length > 0 ? args[0].TrimEnd('/') : null;
            // The user options come from a folder of their own, unless the local service is there to give them.
            if (library == null)
                DMFUtilities.DMFSettings.Current = new RallaVik.DMF.ServiceTypes.UserOptions(Path.Combine(Path.GetTempPath(), "WordAddInHost"));

            var word = new Word.ApplicationClass();
            if (library == null)
                word.Documents.Open("http://sharepoint.example/Shared Documents/Report.docx");
            else
                word.Documents.Add();
            var wordAddIn = Connect("RallaVik.DMF.Word", new WordAddIn(), word, word.COMAddIns);
            var document = (DmfDocumentAutomationService)wordAddIn.Object;
            document.DocumentBeforeDmfSave += (Word.Document doc, ref bool cancel) =>
            {
                Console.WriteLine($"DocumentBeforeDmfSave: {doc.FullName}" + (library == null ? " (the client cancels)" : ""));
                cancel = library == null;
            };
            document.DocumentAfterDmfSave += (doc, success) => Console.WriteLine($"DocumentAfterDmfSave: {success} {doc?.FullName}");
            var properties = new Hashtable { { "Title", "Report" } };
            Console.WriteLine("Word SaveAsAsync answered: " + Await(tcs => document.SaveAsAsync(ref properties, library == null ? null : library + "/Report.docx", library != null, tcs: tcs)));

            var excel = new Excel.ApplicationClass();
            excel.Workbooks.Open(library == null ? "http://sharepoint.example/Shared Documents/Budget.xlsx" : Path.Combine(Path.GetTempPath(), "Budget.xlsx"));
            var excelAddIn = Connect("RallaVik.DMF.Excel", new ExcelAddIn(), excel, excel.COMAddIns);
            var workbook = (DmfWorkbookAutomationService)excelAddIn.Object;
            workbook.WorkbookBeforeDmfSave += (Excel.Workbook wb, ref bool cancel) => cancel = library == null;
            workbook.WorkbookAfterDmfSave += (wb, success) => Console.WriteLine($"WorkbookAfterDmfSave: {success} {wb?.FullName}");
            properties = new Hashtable { { "Title", "Budget" } };
            Console.WriteLine("Excel SaveAsAsync answered: " + Await(tcs => workbook.SaveAsAsync(ref properties, library == null ? null : library + "/Budget.xlsx", library != null, tcs: tcs)));

            var powerPoint = new PowerPoint.ApplicationClass();
            powerPoint.Presentations.Open("http://sharepoint.example/Shared Documents/Pitch.pptx");
            var powerPointAddIn = Connect("RallaVik.DMF.PowerPoint", new PowerPointAddIn(), powerPoint, powerPoint.COMAddIns);
            var presentation = (DmfPresentationAutomationService)powerPointAddIn.Object;
            presentation.PresentationBeforeDmfSave += (PowerPoint.Presentation pres, ref bool cancel) =>
            {
                Console.WriteLine($"PresentationBeforeDmfSave: {pres.FullName} (the client cancels)");
                cancel = true;
            };
            properties = new Hashtable();
            Console.WriteLine("PowerPoint SaveAsAsync answered: " + Await(tcs => presentation.SaveAsAsync(ref properties, tcs: tcs)));

            foreach (var addIn in new[] { wordAddIn, excelAddIn, powerPointAddIn })
                addIn.Connect = false;
            return 0;
        }

        /// <summary>Adds the add-in to the application's COM add-ins and connects it, as Office does at its start.</summary>
        private static COMAddIn Connect(string progId, IDTExtensibility2 addIn, object application, COMAddIns comAddIns)
        {
            var comAddIn = new COMAddInClass(progId, addIn, application);
            ((COMAddInsClass)comAddIns).Add(comAddIn);
            comAddIn.Connect = true;
            Console.WriteLine($"Connected {comAddIn.ProgId}: {comAddIn.Object.GetType().FullName}");
            return comAddIn;
        }

        /// <summary>Calls the service with a remote task and waits for its result.</summary>
        private static object Await(Action<IRemoteTaskCompletionSource> call)
        {
            var tcs = new RemoteTaskCompletionSource();
            call(tcs);
            return ((Task<object>)tcs.Task).Result;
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
