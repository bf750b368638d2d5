/*
 * Adapts the PowerPoint presentation wrapper to IDmfOfficeFile by passing format lookups to the
 * inherited helper, checking for the UDN service through the Office Application, and stripping
 * document information.
 */
using Microsoft.Office.Interop.PowerPoint;

namespace RallaVik.DMF.Office
{
    class DmfPowerPointPresentation : rallavik.office.utilities.PowerPointPresentation, IDmfOfficeFile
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
        return UdnAutomationClient.ServiceExists(Application);
      }

      #endregion


      public void RemoveDocumentInformation()
      {
        // ppRDIAll asks PowerPoint to remove every kind of document information at once.
        File.RemoveDocumentInformation(PpRemoveDocInfoType.ppRDIAll);
      }
    }
}
