/*
 * Adapts the Word document wrapper to IDmfOfficeFile. Focus requests are logged and then sent to
 * the active window. Format lookups go to the inherited helper, UDN availability is checked
 * through the Office Application, and all document information is removed from the file.
 */
using Microsoft.Office.Interop.Word;
using rallavik.office.utilities;
using log4net;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// Summary description for DmfWordDocument.
    /// </summary>
    public partial class DmfWordDocument : WordDocument, IDmfOfficeFile
    {
  
  #region IDmfOfficeFile Members

      public void SetFocus()
      {
        // The level check skips the Info call when the info level is disabled.
        if (s_log.IsInfoEnabled)
        {
          s_log.Info("SetFocus");
        }
        ActiveWindow.SetFocus();
      }

      public int GetFileFormat(string name)
      {
        return wdGetFileFormat(name);
      }

      public bool IsUdnEnabled()
      {
        return UdnAutomationClient.ServiceExists(Application);
      }

    #endregion

      public void RemoveDocumentInformation()
      {
        File.RemoveDocumentInformation(WdRemoveDocInfoType.wdRDIAll);
      }

        /// <summary>
        /// The logger for this class.
        /// </summary>
        private static readonly ILog s_log = LogManager.GetLogger("Initialize Word Logger");

    }
}
