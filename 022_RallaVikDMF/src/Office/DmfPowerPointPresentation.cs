/*
 * Exposes a PowerPoint presentation wrapper through IDmfOfficeFile so callers can treat it like
 * the other Office file types, passing each call to the inherited helpers or the underlying
 * presentation.
 */
#region Using Directives

using rallavik.office.utilities;
using Microsoft.Win32;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;

#endregion

namespace RallaVik.DMF.Office
{
	internal partial class DmfPowerPointPresentation : PowerPointPresentation, IDmfOfficeFile
    {
        #region IDmfOfficeFile Members

        public void SetFocus()
        {
        }

        public int GetFileFormat(string name)
        {
            return ppGetFileFormat(name);
        }

        public bool IsUdnEnabled()
        {
            // The UDN service check is made against the presentation's host application.
            return UdnAutomationClient.ServiceExists(File.Application);
        }

        public void RemoveDocumentInformation()
        {
            // ppRDIAll asks PowerPoint to strip every category of document information at once.
            File.RemoveDocumentInformation(PowerPoint.PpRemoveDocInfoType.ppRDIAll);
        }

        #endregion
    }
}
