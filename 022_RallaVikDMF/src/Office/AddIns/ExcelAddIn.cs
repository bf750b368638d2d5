using System;
using System.Runtime.InteropServices;
using RallaVik.DMF.Office.Extensibility.Excel;

namespace RallaVik.DMF.Office.AddIns
{
    /// <summary>The Excel add-in: hands out DmfWorkbookAutomationService.</summary>
    [ComVisible(true), ProgId("RallaVik.DMF.Excel"), Guid("11C8DAF8-84BA-4105-A210-C4E8C3E8E2CC"), ClassInterface(ClassInterfaceType.None)]
    public class ExcelAddIn : OfficeAddIn
    {
        protected override IDisposable CreateService(object application)
        {
            return new DmfWorkbookAutomationServiceClass((Microsoft.Office.Interop.Excel.Application)application);
        }
    }
}
