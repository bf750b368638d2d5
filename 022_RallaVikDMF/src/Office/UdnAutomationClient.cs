/*
 * Finds the UDN automation service object that a loaded COM add-in exposes in Word, Excel or
 * PowerPoint. Each GetService overload walks the application's COMAddIns, reads each add-in's
 * Object, and returns the first one of that application's service type, or null if none is found.
 * The ServiceExists overloads report whether such an object was found. The private constructor
 * leaves only the static members usable.
 */
using System;
using System.Linq;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Excel;
using Microsoft.Office.Interop.PowerPoint;
using Microsoft.Office.Interop.Word;

using WordApplication = Microsoft.Office.Interop.Word.Application;
using ExcelApplication = Microsoft.Office.Interop.Excel.Application;
using PowerPointApplication = Microsoft.Office.Interop.PowerPoint.Application;
using WordUdnDocumentAutomationService = RallaVik.UDN.Interop.Word.UdnDocumentAutomationService;
using ExcelUdnWorkbookAutomationService = RallaVik.UDN.Interop.Excel.UdnWorkbookAutomationService;
using PowerPointUdnPresentationAutomationService = RallaVik.UDN.Interop.PowerPoint.UdnPresentationAutomationService;
using  DMFUtilities;

namespace RallaVik.DMF.Office
{
    public class UdnAutomationClient
    {
        private UdnAutomationClient(){}

#pragma warning disable CA1416
        internal static WordUdnDocumentAutomationService GetService(WordApplication application)
        {
            // An add-in whose Object is null fails the `is` test and is passed over. OfType skips
            // any entry that is not a COMAddIn.
            return application.COMAddIns.OfType<COMAddIn>()
                              .Select(x => x.Object)
                              .FirstOrDefault(x => x is WordUdnDocumentAutomationService) as WordUdnDocumentAutomationService;
        }

        internal static ExcelUdnWorkbookAutomationService GetService(ExcelApplication application)
        {
            return application.COMAddIns.OfType<COMAddIn>()
                              .Select(x => x.Object)
                              .FirstOrDefault(x => x is ExcelUdnWorkbookAutomationService) as ExcelUdnWorkbookAutomationService;
        }

        internal static PowerPointUdnPresentationAutomationService GetService(PowerPointApplication application)
        {
            return application.COMAddIns.OfType<COMAddIn>()
                              .Select(x => x.Object)
                              .FirstOrDefault(x => x is PowerPointUdnPresentationAutomationService) as PowerPointUdnPresentationAutomationService;
        }
#pragma warning restore CA1416

        /// <summary>
        /// Each call performs a new scan of the add-in collection, with nothing cached between
        /// calls.
        /// </summary>
        public static bool ServiceExists(WordApplication application)
        {
            return GetService(application) != null;
        }

        public static bool ServiceExists(ExcelApplication application)
        {
            return GetService(application) != null;
        }

        public static bool ServiceExists(PowerPointApplication application)
        {
            return GetService(application) != null;
        }

    }
}
