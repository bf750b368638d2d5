/*
 * Adapts a Word document wrapper to IDmfOfficeFile, logging focus requests and handing format
 * lookup, UDN checks and document information removal to the base wrapper, the UDN automation
 * client and the Word object model.
 */
using RallaVik.DMF.Extensibility;
using rallavik.office.utilities;
using log4net;
using Microsoft.Office.Interop.Word;

using currentLib = rallavik.office.utilities;

namespace RallaVik.DMF.Office
{
    public class DmfWordDocument : WordDocument, IDmfOfficeFile
    {
        /// <summary>
        /// Runs once before any instance member, so s_log is set before SetFocus uses it.
        /// </summary>
        static DmfWordDocument()
        {
            s_log = LogManager.GetLogger("Initialize Word Logger");
        }

        public void SetFocus()
        {
            // Checking the level first skips the call when info logging is off.
            if (s_log.IsInfoEnabled)
                s_log.Info("SetFocus");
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

        public void RemoveDocumentInformation()
        {
            // wdRDIAll removes every kind of document information in one call.
            File.RemoveDocumentInformation(WdRemoveDocInfoType.wdRDIAll);
        }
    }
}
