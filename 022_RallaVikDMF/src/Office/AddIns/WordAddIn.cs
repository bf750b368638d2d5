using System;
using System.Runtime.InteropServices;
using RallaVik.DMF.Office.Extensibility.Word;

namespace RallaVik.DMF.Office.AddIns
{
    /// <summary>The Word add-in: hands out DmfDocumentAutomationService.</summary>
    [ComVisible(true), ProgId("RallaVik.DMF.Word"), Guid("06EB27B8-CD30-4907-BEB5-C98DE4E83B27"), ClassInterface(ClassInterfaceType.None)]
    public class WordAddIn : OfficeAddIn
    {
        protected override IDisposable CreateService(object application)
        {
            return new DmfDocumentAutomationServiceClass((Microsoft.Office.Interop.Word.Application)application);
        }
    }
}
