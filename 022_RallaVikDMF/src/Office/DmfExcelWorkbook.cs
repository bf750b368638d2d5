using System.Collections;
using Microsoft.Office.Interop.Excel;
using rallavik.office.utilities;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.WebServices.DMF.EDLS;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// Excel side of IDmfOfficeFile, as DmfWordDocument and DmfPowerPointPresentation: the wrapper of one open
    /// workbook that the Excel manager saves to SharePoint.
    /// </summary>
    internal class DmfExcelWorkbook : ExcelWorkbook, IDmfOfficeFile
    {
        /// <summary>Wraps the workbook on its own, outside any tracked file collection.</summary>
        public DmfExcelWorkbook(Workbook file)
            : base(file, null)
        {
        }

        public Hashtable DefaultProperties { get; set; }

        public bool HideDefaultProperties { get; set; }

        public ImvSpList CurrentList { get; set; }

        public PrincipalPermissionCollection EDLSPermissions { get; set; }

        /// <summary>Left empty, as for a presentation.</summary>
        public void SetFocus()
        {
        }

        public int GetFileFormat(string name)
        {
            return xlGetFileFormat(name);
        }

        public bool IsUdnEnabled()
        {
            return UdnAutomationClient.ServiceExists(File.Application);
        }

        public void RemoveDocumentInformation()
        {
            File.RemoveDocumentInformation(XlRemoveDocInfoType.xlRDIAll);
        }
    }
}
