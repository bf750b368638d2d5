using System;
using System.Runtime.InteropServices;
using RallaVik.DMF.Office.Extensibility.PowerPoint;

namespace RallaVik.DMF.Office.AddIns
{
    /// <summary>The PowerPoint add-in: hands out DmfPresentationAutomationService.</summary>
    [ComVisible(true), ProgId("RallaVik.DMF.PowerPoint"), Guid("C59CB1A4-3861-43B8-B68A-1898F44BEDA7"), ClassInterface(ClassInterfaceType.None)]
    public class PowerPointAddIn : OfficeAddIn
    {
        protected override IDisposable CreateService(object application)
        {
            return new DmfPresentationAutomationServiceClass((Microsoft.Office.Interop.PowerPoint.Application)application);
        }
    }
}
