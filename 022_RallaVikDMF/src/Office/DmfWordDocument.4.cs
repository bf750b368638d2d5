/*
 * Adapts a Word document wrapper to the IDmfOfficeFile contract, delegating format lookup, UDN
 * service detection and metadata removal. A static constructor sets the shared logger before any
 * instance method can use it.
 */
using log4net;
using Microsoft.Office.Interop.Word;
using WordApplication = rallavik.office.utilities.WordApplication;
using WordDocument = rallavik.office.utilities.WordDocument;


namespace RallaVik.DMF.Office
{
  public class DmfWordDocument : WordDocument, IDmfOfficeFile
  {
    public void SetFocus()
    {
      // The level check skips the log call when Info logging is off.
      if ( s_log.IsInfoEnabled )
        s_log.Info( "SetFocus" );

      ActiveWindow.SetFocus();
    }


    public int GetFileFormat( string name )
    {
      return wdGetFileFormat( name );
    }

    public bool IsUdnEnabled()
    {
      return UdnAutomationClient.ServiceExists( Application );
    }

    public void RemoveDocumentInformation()
    {
      // wdRDIAll removes every kind of document information Word tracks in one call.
      File.RemoveDocumentInformation( WdRemoveDocInfoType.wdRDIAll );
    }



    #region Instance

    static DmfWordDocument()
    {
      s_log = LogManager.GetLogger( "Initialize Word Logger" );
    }

    #endregion
  }
}
