/*
 * Exposes a Word document wrapper through IDmfOfficeFile, passing each call to the inherited
 * helpers or to Word, and logs focus requests through one shared log4net logger.
 */
using RallaVik.DMF.Extensibility;
using log4net;
using Microsoft.Office.Interop.Word;
using Microsoft.Win32;

namespace RallaVik.DMF.Office
{
	using wwd = Microsoft.Office.Interop.Word.WdSaveFormat;

	public class DmfWordDocument : rallavik.office.utilities.WordDocument, IDmfOfficeFile
    {
        static DmfWordDocument()
        {
            // The logger name is fixed, so every instance writes through the same logger, created
            // before any member of the class is first used.
            s_log = LogManager.GetLogger("Initialize Word Logger");
        }

        public void SetFocus()
        {
            // Checking IsInfoEnabled first skips the logging call when info level is off.
            if (s_log.IsInfoEnabled) s_log.Info("SetFocus");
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
            // wdRDIAll removes every category of document information in one call.
            File.RemoveDocumentInformation(WdRemoveDocInfoType.wdRDIAll);
        }
    }
}
